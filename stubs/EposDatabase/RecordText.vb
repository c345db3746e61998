' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Helpers shared by the record encoders and decoders of this stand-in.

Imports System.Globalization

''' <summary>
''' One record encodes as one line of text: its fields joined by a separator character, numbers and
''' dates rendered the same in every culture, and no control character inside a field (so no record
''' can hold a line feed, a carriage return or any separator). Decoders read fields by position and
''' take a missing field as empty.
''' </summary>
Friend Module cRecordText

    Friend Const REC_DATE_FORMAT As String = "yyyyMMddHHmmss"

    ''' <summary>
    ''' Joins the values with chSeparator. Strings lose their control characters, Booleans become
    ''' True/False, enums their number, Doubles the invariant round-trip form, Dates yyyyMMddHHmmss.
    ''' </summary>
    Friend Function RecJoin(ByVal chSeparator As Char, ByVal ParamArray arrValues() As Object) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To arrValues.Length - 1
            If i > 0 Then sb.Append(chSeparator)
            sb.Append(RecValue(arrValues(i)))
        Next
        Return sb.ToString
    End Function

    Friend Function RecValue(ByVal objValue As Object) As String
        If objValue Is Nothing Then Return String.Empty
        If TypeOf objValue Is String Then Return RecText(CStr(objValue))
        If TypeOf objValue Is Boolean Then Return If(CBool(objValue), "True", "False")
        If TypeOf objValue Is Date Then Return RecDateText(CDate(objValue))
        If TypeOf objValue Is [Enum] Then Return Convert.ToInt64(objValue).ToString(CultureInfo.InvariantCulture)
        If TypeOf objValue Is Double Then Return CDbl(objValue).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf objValue Is Single Then Return CSng(objValue).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf objValue Is IFormattable Then Return DirectCast(objValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return RecText(objValue.ToString)
    End Function

    ''' <summary>
    ''' Nothing becomes "", and every control character (below Chr(32)) becomes a space.
    ''' </summary>
    Friend Function RecText(ByVal szValue As String) As String
        If szValue Is Nothing Then Return String.Empty
        Dim arrChars() As Char = szValue.ToCharArray
        For i As Integer = 0 To arrChars.Length - 1
            If AscW(arrChars(i)) < 32 Then arrChars(i) = " "c
        Next
        Return New String(arrChars)
    End Function

    ''' <summary>
    ''' Splits szData on chSeparator; Nothing gives an empty array.
    ''' </summary>
    Friend Function RecSplit(ByVal szData As String, ByVal chSeparator As Char) As String()
        If szData Is Nothing OrElse szData.Length = 0 Then Return New String() {}
        Return szData.Split(chSeparator)
    End Function

    ''' <summary>
    ''' Field iIndex, or "" when the text is too short to have it.
    ''' </summary>
    Friend Function RecField(ByVal arrFields() As String, ByVal iIndex As Integer) As String
        If arrFields Is Nothing OrElse iIndex < 0 OrElse iIndex >= arrFields.Length Then Return String.Empty
        If arrFields(iIndex) Is Nothing Then Return String.Empty
        Return arrFields(iIndex)
    End Function

    Friend Function RecDateText(ByVal dtValue As Date) As String
        Return dtValue.ToString(REC_DATE_FORMAT, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads a yyyyMMddHHmmss field; anything else gives Date.MinValue.
    ''' </summary>
    Friend Function RecToDate(ByVal szValue As String) As Date
        Dim dtResult As Date
        If szValue IsNot Nothing AndAlso Date.TryParseExact(szValue.Trim, REC_DATE_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.None, dtResult) Then
            Return dtResult
        End If
        Return Date.MinValue
    End Function

    ' Recordset values arrive as Objects (numbers, dates, text or DBNull).
    Friend Function RecObjToLong(ByVal objValue As Object) As Long
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return 0
        If TypeOf objValue Is String Then Return cUtilities.StringToLong(CStr(objValue))
        Try
            Return Convert.ToInt64(objValue, CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Friend Function RecObjToDouble(ByVal objValue As Object) As Double
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return 0
        If TypeOf objValue Is String Then Return cUtilities.StringToDouble(CStr(objValue))
        Try
            Return Convert.ToDouble(objValue, CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Friend Function RecObjToDate(ByVal objValue As Object) As Date
        If objValue Is Nothing OrElse TypeOf objValue Is DBNull Then Return Date.MinValue
        If TypeOf objValue Is Date Then Return CDate(objValue)
        If TypeOf objValue Is String Then
            ' The record form first (yyyyMMddHHmmss), then any invariant date text.
            Dim szValue As String = CStr(objValue)
            Dim dtResult As Date = RecToDate(szValue)
            If dtResult <> Date.MinValue Then Return dtResult
            If Date.TryParse(szValue, CultureInfo.InvariantCulture, DateTimeStyles.None, dtResult) Then Return dtResult
        End If
        Return Date.MinValue
    End Function

End Module
