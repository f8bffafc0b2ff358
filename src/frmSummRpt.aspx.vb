' Builds a PDF summary of SMS messages sent in a date range, grouped by recipient country, and
' writes it back as the page response. Page_Load reads the two dates from the query string and
' loads the sent messages and the country-code table into page-level DataTables. countSMS then
' tallies each recipient into the single result table that mdsResultInitialization creates. That
' table is bound to the local report, the date parameters are set, and the rendered PDF bytes
' replace the page output. The result table must exist before countSMS runs, and the code table
' must be loaded before the code and country lookups, because they all filter these shared tables.
Imports Microsoft.Reporting.WebForms

Public Class form_Report_frmSummRpt
    Inherits System.Web.UI.Page

    Protected WithEvents ReportViewer1 As Global.Microsoft.Reporting.WebForms.ReportViewer
    Protected WithEvents ObjectDataSource1 As Global.System.Web.UI.WebControls.ObjectDataSource
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' mdtSMS receives the RecipientId and Recipient columns from getSMS, and mdtCountry receives
    ''' the code and country columns from the parameterless getCountry.
    ''' </summary>
    Private mdtSMS As New DataTable
    Private mdtCountry As New DataTable
    Private Common As New cCommon
    ''' <summary>
    ''' mdsResult gets one table (Category, Count, PHeader) from mdsResultInitialization, and
    ''' countSMS fills it before Page_Load binds Tables(0) to the report.
    ''' </summary>
    Private mdsResult As New DataSet
    ''' <summary>
    ''' These labels are written into the Category column and reused in Select filters. The country
    ''' name is compared with strMALAYSIA after ToUpper, so any casing of Malaysia in the code table
    ''' matches.
    ''' </summary>
    Private strMALAYSIA As String = "MALAYSIA"
    Private strUNKNOWN As String = "UNKNOWN"
    Private strOtherCountries As String = "OTHER COUNTRIES"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim dteDateFr As Date
        Dim dteDateTo As Date

        mdsResultInitialization()

        Try
            ' The query-string text is converted with CType, so a value that cannot be parsed as a
            ' date throws, and the Catch rethrows it.
            dteDateFr = CType(Request.QueryString("dteDateFr"), Date)
            dteDateTo = CType(Request.QueryString("dteDateTo"), Date)

            'Get All SMS Sent on Selected Date Range
            getSMS(dteDateFr, dteDateTo)

            'Get Country Code
            getCountry()

            'Group SMS Sent By Country
            countSMS()

            ' The name "DataSet1_Summ" must match the dataset name in the report definition, and
            ' only Tables(0) is bound.
            Dim ReportSrcData As ReportDataSource = New ReportDataSource("DataSet1_Summ", mdsResult.Tables(0))
            ' The parameters are set before Refresh and Render, so the rendered report shows the
            ' requested range.
            AddReportParameter(dteDateFr, dteDateTo)
            ReportViewer1.LocalReport.DataSources.Add(ReportSrcData)
            ReportViewer1.LocalReport.EnableExternalImages = True
            ReportViewer1.LocalReport.Refresh()

            'For Export
            Dim deviceInfo As String = Nothing
            Dim bytes() As Byte

            Dim mimeType As String = Nothing
            Dim extension As String = Nothing
            Dim encoding As String = Nothing

            Dim streamIds() As String = Nothing
            Dim warnings() As Warning = Nothing
            ' With deviceInfo Nothing, the PDF renderer uses its defaults. The extension it
            ' returns names the file, so "pdf" gives SMSSumm.pdf.
            bytes = ReportViewer1.LocalReport.Render("PDF", deviceInfo, mimeType, encoding, extension, streamIds, warnings)

            ' Clearing the buffered output discards the page markup, so the response carries only
            ' the PDF bytes.
            Response.Buffer = True
            Response.Clear()

            Response.ContentType = "Application/pdf"
            Response.AddHeader("content-disposition", "inline; filename=SMSSumm." & extension)

            Response.BinaryWrite(bytes)

            Response.Flush()
            Response.End()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' For each message, countSMS resolves a country and then increments the first row matching its
    ''' Category and PHeader, or adds a row with Count 1, so each pair appears at most once.
    ''' Malaysian numbers are bucketed by their three-character header. Other known countries use
    ''' the country name as PHeader. Unmatched numbers use their first four characters.
    ''' </summary>
    Private Sub countSMS()
        Try

            Dim strCountryCode As String
            Dim strCountryName As String
            Dim strPHeader As String
            Dim strFilt As String
            Dim objdtr As DataRow
            Dim drResult() As DataRow

            Dim intI As Integer
            For intI = 0 To mdtSMS.Rows.Count - 1
                ' Recipient is converted with CStr, so a DBNull value would throw here.
                strCountryCode = getCountryCode(CStr(mdtSMS.Rows(intI)("Recipient")))
                strCountryName = getCountry(strCountryCode)
                ' For example, if the code table maps "60" to Malaysia, recipient "60123456789"
                ' falls here and gets PHeader "123".
                If strCountryName.ToUpper = strMALAYSIA Then


                    strPHeader = getPhoneHeaderMALAYSIA(CStr(mdtSMS.Rows(intI)("Recipient")))
                    strFilt = "Category='" & strMALAYSIA & "' and PHeader='" & strPHeader & "' "
                    drResult = mdsResult.Tables(0).Select(strFilt)

                    If drResult.Length > 0 Then
                        drResult(0).BeginEdit()
                        drResult(0)("Count") = drResult(0)("Count") + 1
                        drResult(0).EndEdit()
                    Else
                        objdtr = mdsResult.Tables(0).NewRow
                        objdtr.BeginEdit()
                        objdtr("Category") = strMALAYSIA
                        objdtr("Count") = 1
                        objdtr("PHeader") = strPHeader
                        objdtr.EndEdit()
                        mdsResult.Tables(0).Rows.Add(objdtr)
                    End If
                Else
                    ' An empty name means getCountryCode found no matching prefix.
                    If strCountryName.ToUpper <> "" Then

                        strPHeader = getPhoneHeader(CStr(mdtSMS.Rows(intI)("Recipient")))
                        strFilt = "Category='" & strOtherCountries & "' and PHeader='" & strCountryName & "' "
                        drResult = mdsResult.Tables(0).Select(strFilt)

                        If drResult.Length > 0 Then
                            drResult(0).BeginEdit()
                            drResult(0)("Count") = drResult(0)("Count") + 1
                            drResult(0).EndEdit()
                        Else
                            objdtr = mdsResult.Tables(0).NewRow
                            objdtr.BeginEdit()
                            objdtr("Category") = strOtherCountries
                            objdtr("Count") = 1
                            objdtr("PHeader") = strCountryName
                            objdtr.EndEdit()
                            mdsResult.Tables(0).Rows.Add(objdtr)
                        End If
                    Else
                        ' Unknown numbers are grouped by their first four characters, so
                        ' "99912345" counts under "9991".
                        strPHeader = getPhoneHeader(CStr(mdtSMS.Rows(intI)("Recipient")))
                        strFilt = "Category='" & strUNKNOWN & "' and PHeader='" & strPHeader & "' "
                        drResult = mdsResult.Tables(0).Select(strFilt)

                        If drResult.Length > 0 Then
                            drResult(0).BeginEdit()
                            drResult(0)("Count") = drResult(0)("Count") + 1
                            drResult(0).EndEdit()
                        Else
                            objdtr = mdsResult.Tables(0).NewRow
                            objdtr.BeginEdit()
                            objdtr("Category") = strUNKNOWN
                            objdtr("Count") = 1
                            objdtr("PHeader") = strPHeader
                            objdtr.EndEdit()
                            mdsResult.Tables(0).Rows.Add(objdtr)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' getPhoneHeader returns the first four characters. Substring throws for a number shorter than
    ''' four characters, and the Catch rethrows that exception.
    ''' </summary>
    Private Function getPhoneHeader(ByVal vstrPhoneNo As String) As String
        Try
            Return vstrPhoneNo.Substring(0, 4)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' getPhoneHeaderMALAYSIA returns the three characters at indexes 2 to 4, skipping the first
    ''' two characters. The number needs at least five characters.
    ''' </summary>
    Private Function getPhoneHeaderMALAYSIA(ByVal vstrPhoneNo As String) As String
        Try
            Return vstrPhoneNo.Substring(2, 3)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' getCountryCode tries prefixes of length 2 through 6 and stops at the first one found in
    ''' mdtCountry, so the shortest matching prefix wins. If the table holds both "65" and "6512",
    ''' then "6512345" resolves to "65". When nothing matches, the result is "". A number shorter
    ''' than six characters with no earlier match makes Substring throw.
    ''' </summary>
    Private Function getCountryCode(ByVal vstrPhoneNo As String) As String
        Try
            Dim strCountryCode As String = ""
            Dim strFilt As String
            Dim drResult() As DataRow

            For inti As Integer = 2 To 6
                Dim strTempCountryCode As String
                strTempCountryCode = vstrPhoneNo.Substring(0, inti)
                strFilt = "code='" & strTempCountryCode & "'"
                drResult = mdtCountry.Select(strFilt)
                If drResult.Length > 0 Then
                    strCountryCode = CStr(drResult(0)("code"))
                    Exit For
                End If
            Next

            Return strCountryCode
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' This overload returns the country of the first row whose code equals the argument, or ""
    ''' when no row matches.
    ''' </summary>
    Private Function getCountry(ByVal vstrCountryCode As String) As String
        Try
            Dim strCountry As String = ""
            Dim strFilt As String
            Dim drResult() As DataRow

            strFilt = "code='" & vstrCountryCode & "'"
            drResult = mdtCountry.Select(strFilt)
            If drResult.Length > 0 Then
                strCountry = CStr(drResult(0)("country"))
            Else
                strCountry = ""
            End If

            Return strCountry

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' getSMS selects only messages with IsSend = 1 whose Pdate, reduced to its date part, lies
    ''' within the range, inclusive at both ends. The dates are passed as yyyy-MM-dd strings, keyed
    ''' by the ?-prefixed names used in the SQL, to Common.execReader, which also receives mdtSMS.
    ''' </summary>
    Private Sub getSMS(ByVal vdteDateFr As Date, ByVal vdteDateTo As Date)
        Dim Param As New Hashtable
        Try
            Dim strSQL As String

            strSQL = "SELECT RecipientId,Recipient FROM tpsms.sms where date(Pdate)>=?PdateFr and date(PDate)<=?PdateTo and IsSend=?IsSend"
            Param.Add("?PdateFr", vdteDateFr.ToString("yyyy-MM-dd"))
            Param.Add("?PdateTo", vdteDateTo.ToString("yyyy-MM-dd"))
            Param.Add("?IsSend", 1)
            Common.execReader(strSQL, Param, mdtSMS)

        Catch ex As Exception
            Throw ex
        Finally
            Param = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This overload loads the whole code table with an empty parameter set. It must run before
    ''' countSMS, whose lookups filter mdtCountry.
    ''' </summary>
    Private Sub getCountry()
        Dim strSQL As String
        Dim Param As New Hashtable
        Try
            strSQL = "SELECT  code,country FROM tpsms.cmzcountrycode "

            Common.execReader(strSQL, Param, mdtCountry)

        Catch ex As Exception
            Throw ex
        Finally
            Param = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' mdsResultInitialization builds the three-column result table, with defaults of "" and 0. It
    ''' runs once at the start of Page_Load, so the table is always Tables(0).
    ''' </summary>
    Private Sub mdsResultInitialization()
        Dim objDataTable As New DataTable
        Dim objColumn As DataColumn
        Try


            objColumn = New DataColumn
            objColumn.DataType = System.Type.GetType("System.String")
            objColumn.ColumnName = "Category"
            objColumn.ReadOnly = False
            objColumn.DefaultValue = ""
            objColumn.Unique = False
            objDataTable.Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.DataType = System.Type.GetType("System.Int32")
            objColumn.ColumnName = "Count"
            objColumn.ReadOnly = False
            objColumn.DefaultValue = 0
            objColumn.Unique = False
            objDataTable.Columns.Add(objColumn)

            objColumn = New DataColumn
            objColumn.DataType = System.Type.GetType("System.String")
            objColumn.ColumnName = "PHeader"
            objColumn.ReadOnly = False
            objColumn.DefaultValue = ""
            objColumn.Unique = False
            objDataTable.Columns.Add(objColumn)

            mdsResult.Tables.Add(objDataTable)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' The parameter names must match those in the report definition. The dates use the same
    ''' yyyy-MM-dd format as the query.
    ''' </summary>
    Private Sub AddReportParameter(ByVal dteDateFr As Date, ByVal dteDateTo As Date)
        ' Parameter(1) declares two elements, at indexes 0 and 1.
        Dim Parameter(1) As ReportParameter

        Try
            Parameter(0) = New ReportParameter("strDateFr", dteDateFr.ToString("yyyy-MM-dd"))
            Parameter(1) = New ReportParameter("strDateTo", dteDateTo.ToString("yyyy-MM-dd"))

            ReportViewer1.LocalReport.SetParameters(Parameter)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
