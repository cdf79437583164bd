' Converts files and UTF-8 text to Base64 and decodes Base64 back to UTF-8 text; clsHypCut uses
' the decoder on service replies and job files.
Imports System.Text
Imports System.IO
Imports System.Threading

Module modBase64
    Public Function FileToBase64(ByVal vFileName As String) As String
        Dim FileBytes() As Byte = Nothing

        If File.Exists(vFileName) Then
            Dim vIdx As Integer = 0
            ' Retries a locked or busy file: up to eleven reads, with a one-second pause after
            ' each of the first nine failures.
            Do While IsNothing(FileBytes) And vIdx <= 10
                Try
                    vIdx += 1
                    FileBytes = File.ReadAllBytes(vFileName)
                Catch ex As Exception
                    If vIdx < 10 Then
                        Threading.Thread.Sleep(1000)
                    End If
                End Try
            Loop
        End If

        Return Convert.ToBase64String(FileBytes)
    End Function

    Public Function StringToBase64(s As String) As String
        Dim byt = System.Text.Encoding.UTF8.GetBytes(s)
        Return System.Convert.ToBase64String(byt)
    End Function

    Public Function Base64ToString(s As String) As String
        ' Input that is not valid Base64 throws FormatException.
        Return System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(s))
    End Function

End Module
