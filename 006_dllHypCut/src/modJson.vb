' Turns a DataTable into a JSON list of row dictionaries that map column names to strings. Turns a
' DataSet into a JSON object keyed by table name, the same shape clsHypCut reads from jobres*.dat
' files.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization

Module modJson

    Public Function GetJsonFromDataSet(ByVal ds As DataSet) As String
        Dim vDicDs As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))

        For Each dt As DataTable In ds.Tables
            vDicDs.Add(dt.TableName, GetTableSerialized(dt))
        Next

        Dim json As String = JsonConvert.SerializeObject(vDicDs)
        Return json
    End Function

    Public Function GetJsonFromDataTable(ByVal dt As DataTable) As String
        Dim json As String = JsonConvert.SerializeObject(GetTableSerialized(dt))
        Return json
    End Function


    ''' <summary>
    ''' Trasformo i dati di una tabella in formato dictionary
    ''' </summary>
    ''' <param name="dt">DataTable(Tabella)</param>
    ''' <returns>List of Dictionary</returns>

    Public Function GetTableSerialized(dt As DataTable) As List(Of Dictionary(Of String, Object))
        Dim listItems As New List(Of Dictionary(Of String, Object))()
        For Each row As DataRow In dt.Rows
            Dim dic As New Dictionary(Of String, Object)()
            For Each col As DataColumn In dt.Columns
                ' Double columns use the round-trip "R" format under en-US, so 1234.5 becomes
                ' "1234.5" whatever the machine's culture, and the text parses back to the same
                ' value.
                If col.DataType Is GetType(Double) Then
                    Dim ci As New CultureInfo("en-US")
                    Dim vValue As Double = 0
                    ' DBNull or a value that cannot convert leaves vValue at 0, so it is written as
                    ' "0".
                    Try
                        vValue = row(col.ColumnName)
                    Catch ex As Exception

                    End Try
                    dic.Add(col.ColumnName, vValue.ToString("R", ci))
                Else
                    ' Every other type uses its default ToString, which depends on the current
                    ' culture for dates and decimals; DBNull becomes an empty string.
                    dic.Add(col.ColumnName, row(col.ColumnName).ToString())
                End If
            Next
            listItems.Add(dic)
        Next

        Return listItems
    End Function


End Module
