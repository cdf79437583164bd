Public Class UnicodeStrings

End Class
