''' <summary>
''' Shows the main window, whose Load handler scans before any click, and checks that its device
''' list holds three rows.
''' </summary>
Public Class MainWindowTests
    <Fact>
    Public Sub MainWindowListsTheDevicesWhenItOpens()
        DeviceClassCollection.RegKey = Nothing
        Using window As New frmMain()
            window.Show()
            Dim list As ListView = CType(window.Controls.Find("lvDevices", True)(0), ListView)
            Assert.Equal(3, list.Items.Count)
            window.Close()
        End Using
    End Sub
End Class
