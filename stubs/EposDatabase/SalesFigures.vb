' Stand-in for the till's sales figures (the sales database the maker's reports are built from):
' the plain file Sales.txt in the app folder, one sale a line:
' EcrNo,yyyyMMddHHmmss,Report,Offset,SubOffset,SubOffset2,TotalField,Qty,Value
' Report is a cReportTotals.eNumReports number (fixed-totals lines hold a till's takings, cash
' declaration lines what its clerk counted); Qty and Value are in the invariant form.
Imports System.IO

Public Class cSalesFigures
    Public Const FILENAME As String = "Sales.txt"

    Public m_iEcrNo As Integer
    Public m_dtDate As Date
    Public m_eReport As cReportTotals.eNumReports
    Public m_lOffset As Long
    Public m_lSubOffset As Long
    Public m_lSubOffset2 As Long
    Public m_iTotalField As Integer
    Public m_dQty As Double
    Public m_dValue As Double

    Public ReadOnly Property Line() As String
        Get
            Return cRecordText.RecJoin(","c, m_iEcrNo, m_dtDate, m_eReport, m_lOffset, m_lSubOffset, m_lSubOffset2, m_iTotalField, m_dQty, m_dValue)
        End Get
    End Property

    ''' <summary>
    ''' The sales of the file in szAppPath; none when there is no file.
    ''' </summary>
    Public Shared Function Load(ByVal szAppPath As String) As List(Of cSalesFigures)
        Dim arrSales As New List(Of cSalesFigures)
        If Not File.Exists(szAppPath & FILENAME) Then Return arrSales
        For Each szLine As String In File.ReadAllLines(szAppPath & FILENAME)
            If szLine.Trim.Length = 0 Then Continue For
            Dim arrFields() As String = cRecordText.RecSplit(szLine, ","c)
            Dim objSale As New cSalesFigures
            objSale.m_iEcrNo = cUtilities.StringToInt(cRecordText.RecField(arrFields, 0))
            objSale.m_dtDate = cRecordText.RecToDate(cRecordText.RecField(arrFields, 1))
            objSale.m_eReport = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 2)), cReportTotals.eNumReports)
            objSale.m_lOffset = cUtilities.StringToLong(cRecordText.RecField(arrFields, 3))
            objSale.m_lSubOffset = cUtilities.StringToLong(cRecordText.RecField(arrFields, 4))
            objSale.m_lSubOffset2 = cUtilities.StringToLong(cRecordText.RecField(arrFields, 5))
            objSale.m_iTotalField = cUtilities.StringToInt(cRecordText.RecField(arrFields, 6))
            objSale.m_dQty = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 7))
            objSale.m_dValue = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 8))
            arrSales.Add(objSale)
        Next
        Return arrSales
    End Function

    Public Shared Sub Save(ByVal szAppPath As String, ByVal arrSales As List(Of cSalesFigures))
        Dim arrLines As New List(Of String)
        For Each objSale As cSalesFigures In arrSales
            arrLines.Add(objSale.Line)
        Next
        File.WriteAllLines(szAppPath & FILENAME, arrLines)
    End Sub
End Class
