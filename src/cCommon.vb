''' <summary>
''' Database access for the pages: the "tpsms" connection string in Web.config.
''' </summary>
Public Class cCommon

    ''' <summary>
    ''' Runs strSQL with each entry of Param as a parameter of that name ("?PdateFr") and loads
    ''' the rows into dtResult.
    ''' </summary>
    Public Sub execReader(ByVal strSQL As String, ByVal Param As Hashtable, ByVal dtResult As DataTable)
        Using objConn As New MySqlConnection(ConfigurationManager.ConnectionStrings("tpsms").ConnectionString),
              objCmd As New MySqlCommand(strSQL, objConn)
            For Each objParam As DictionaryEntry In Param
                objCmd.Parameters.AddWithValue(CStr(objParam.Key), objParam.Value)
            Next
            objConn.Open()
            dtResult.Load(objCmd.ExecuteReader())
        End Using
    End Sub
End Class
