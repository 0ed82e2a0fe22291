' Stand-in for GetObject(, "Excel.Application") (no COM here): Mono's Visual Basic runtime cannot
' reach a running Excel, so this module in the global namespace takes the call and returns the first
' stand-in Application still running: shown (Visible = True) and not quit, as Excel registers an
' instance only once it is visible.
Imports Microsoft.Office.Interop.Excel

Public Module modGetObject
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If String.IsNullOrEmpty(PathName) AndAlso String.Equals([Class], "Excel.Application", StringComparison.OrdinalIgnoreCase) Then
            SyncLock Application.g_tblRunning
                If Application.g_tblRunning.Count <> 0 Then Return Application.g_tblRunning(0)
            End SyncLock
        End If
        Throw New Exception("Cannot create ActiveX component.")
    End Function
End Module
