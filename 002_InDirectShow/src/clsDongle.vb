''' <summary>
''' Keeps the licence level of each name in the settings of "TB-WebCam_Net", section "Dongle", where
''' clsDx reads its "DirectShow" setting. A name with nothing stored is None.
''' </summary>
Friend Class clsDongle

    Public Function GetDongle(ByVal Name As String) As TB_Interface.clsInterfaces.DongleEnum
        Return CInt(GetSetting("TB-WebCam_Net", "Dongle", Name, "0"))
    End Function

    Public Sub SetDongle(ByVal Name As String, ByVal Level As TB_Interface.clsInterfaces.DongleEnum)
        SaveSetting("TB-WebCam_Net", "Dongle", Name, CInt(Level).ToString())
    End Sub

End Class
