' Stand-in for the ReportViewer web control's local report, which no package registry here serves.
' It reads the parameters, data sets and fields of the report definition at ReportPath and renders
' the parameter values and a table of each data set's rows as a PDF; it lays out nothing else of
' the definition.

Public Class ReportViewer
    Inherits System.Web.UI.WebControls.WebControl

    Public ReadOnly Property LocalReport As New LocalReport
End Class

Public Class LocalReport
    ''' <summary>The report definition, relative to the application's folder.</summary>
    Public Property ReportPath As String
    Public Property EnableExternalImages As Boolean
    Public ReadOnly Property DataSources As New List(Of ReportDataSource)
    Private ReadOnly mParameters As New List(Of ReportParameter)

    Private Function Declared(ByVal strKind As String, Optional ByVal objIn As XContainer = Nothing) As IEnumerable(Of XElement)
        If objIn Is Nothing Then objIn = XDocument.Load(Path.Combine(HttpRuntime.AppDomainAppPath, ReportPath))
        Return objIn.Descendants().Where(Function(x) x.Name.LocalName = strKind)
    End Function

    ''' <summary>
    ''' Refresh does nothing in this stub, whereas the real LocalReport reprocesses the report.
    ''' </summary>
    Public Sub Refresh()
    End Sub

    ''' <summary>
    ''' Each call here appends its parameters, so a name set twice is printed twice; the real
    ''' SetParameters replaces the earlier value instead.
    ''' </summary>
    Public Sub SetParameters(ByVal parameters As IEnumerable(Of ReportParameter))
        Dim lstDeclared = Declared("ReportParameter").Select(Function(x) x.@Name).ToList()
        For Each objParameter In parameters
            If Not lstDeclared.Contains(objParameter.Name) Then
                Throw New ArgumentException("The report definition declares no parameter " & objParameter.Name)
            End If
            mParameters.Add(objParameter)
        Next
    End Sub

    ''' <summary>
    ''' deviceInfo is ignored here.
    ''' </summary>
    Public Function Render(ByVal format As String, ByVal deviceInfo As String, ByRef mimeType As String, ByRef encoding As String,
                           ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
        ' Only "PDF" is accepted in this stub, while the real LocalReport also renders formats
        ' such as Excel, Word and Image.
        If format <> "PDF" Then Throw New NotSupportedException(format)
        Using objStream As New MemoryStream
            Dim objPdf As New Document
            PdfWriter.GetInstance(objPdf, objStream)
            objPdf.Open()
            For Each objParameter In mParameters
                objPdf.Add(New Paragraph(objParameter.Name & ": " & objParameter.Value))
            Next
            For Each objDataSet In Declared("DataSet")
                Dim objSource = DataSources.FirstOrDefault(Function(x) x.Name = objDataSet.@Name)
                If objSource Is Nothing Then Throw New InvalidOperationException("No data source for data set " & objDataSet.@Name)
                Dim lstFields = Declared("Field", objDataSet).ToList()
                Dim lstColumns = lstFields.Select(Function(x) Declared("DataField", x).First().Value).ToList()
                Dim objTable As New PdfPTable(lstFields.Count)
                objTable.SpacingBefore = 10
                lstFields.ForEach(Sub(x) objTable.AddCell(x.@Name))
                For Each objRow As DataRow In CType(objSource.Value, DataTable).Rows
                    lstColumns.ForEach(Sub(x) objTable.AddCell(objRow(x).ToString()))
                Next
                objPdf.Add(objTable)
            Next
            objPdf.Close()
            mimeType = "application/pdf"
            fileNameExtension = "pdf"
            streams = {}
            warnings = {}
            Return objStream.ToArray()
        End Using
    End Function
End Class

Public Class ReportDataSource
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As Object

    Public Sub New(ByVal name As String, ByVal dataSourceValue As Object)
        Me.Name = name
        Value = dataSourceValue
    End Sub
End Class

Public Class ReportParameter
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As String

    Public Sub New(ByVal name As String, ByVal value As String)
        Me.Name = name
        Me.Value = value
    End Sub
End Class

Public Class Warning
End Class
