''' <summary>
''' Holds six text values, trimming each assigned value and cutting it to a maximum length:
''' Indirizzo and Comune to 60 characters, NumeroCivico to 8, CAP to 5 and Provincia to 2, which is
''' also upper-cased. The trim comes before the length check and again after the cut, so "  mi  "
''' stores as "MI" in Provincia, and a value whose 60th character is a space ends up shorter than
''' 60. These five setters call Trim on their argument, so assigning Nothing to them raises an
''' exception. Nazione is stored as given, and every value is Nothing until set.
''' </summary>
Public Class Sede
    Private vIndirizzo As String
    Private vNumeroCivico As String
    Private vCAP As String
    Private vComune As String
    Private vProvincia As String
    Private vNazione As String

    Public Sub New()
        vProvincia = Nothing
    End Sub

    Public Property Indirizzo() As String
        Get
            Return vIndirizzo
        End Get
        Set(ByVal value As String)
            value = value.Trim()
            If value.Length > 60 Then
                vIndirizzo = value.Substring(0, 60).Trim()
            Else
                vIndirizzo = value
            End If
        End Set
    End Property
    Public Property NumeroCivico() As String
        Get
            Return vNumeroCivico
        End Get
        Set(ByVal value As String)
            value = value.Trim()
            If value.Length > 8 Then
                vNumeroCivico = value.Substring(0, 8).Trim()
            Else
                vNumeroCivico = value
            End If
        End Set
    End Property
    Public Property CAP() As String
        Get
            Return vCAP
        End Get
        Set(ByVal value As String)
            value = value.Trim()
            If value.Length > 5 Then
                vCAP = value.Substring(0, 5).Trim()
            Else
                vCAP = value
            End If
        End Set
    End Property
    Public Property Comune() As String
        Get
            Return vComune
        End Get
        Set(ByVal value As String)
            value = value.Trim()
            If value.Length > 60 Then
                vComune = value.Substring(0, 60).Trim()
            Else
                vComune = value
            End If
        End Set
    End Property
    Public Property Provincia() As String
        Get
            Return vProvincia
        End Get
        Set(ByVal value As String)
            value = value.Trim().ToUpper
            If value.Length > 2 Then
                vProvincia = value.Substring(0, 2).Trim()
            Else
                vProvincia = value
            End If
        End Set
    End Property
    Public Property Nazione() As String
        Get
            Return vNazione
        End Get
        Set(ByVal value As String)
            vNazione = value
        End Set
    End Property


End Class
