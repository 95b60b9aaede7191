Public Class dts2
    Public main_dir As String = Application.StartupPath & "\"
    Public appname1 As String = "Data Tracking App"
    Public lbls() As String = {"Category", "Item Name", "Sub Category", "Date", "Status", "Owner", "Location", "Notes"}
End Class
