' Stand-in for the till's clock (a device): it records each time it is given, one line a call in
' DeviceDateTime.txt under the app folder, and leaves the machine's clock alone.
Imports System.IO

Public Class DeviceDateTime
    Public Sub SetDeviceTime(ByVal szAppPath As String, ByVal dtNew As DateTime, ByVal szCaller As String)
        File.AppendAllText(szAppPath & "DeviceDateTime.txt", dtNew.ToString("yyyy-MM-dd HH:mm:ss") & "," & szCaller & Environment.NewLine)
    End Sub
End Class
