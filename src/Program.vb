''' <summary>
''' The start: the licence check for this device, then the main window.
''' </summary>
Module Program

    Sub Main()
        Dim lic As New Licencing
        Dim id As String = DeviceID.GetDeviceID()
        Dim licFile As String = IO.Path.Combine(Application.StartupPath, "licence.key")
        If Not lic.ValidKey(id, lic.ReadLicenceKey(licFile)) AndAlso Not lic.ValidKey(id, lic.InputLicenceKey(licFile, id)) Then
            MsgBox("The registration key is not valid for this device (" & id & ").", MsgBoxStyle.Critical, "Yubotu")
            Return
        End If
        Application.Run(New MainForm)
    End Sub

End Module
