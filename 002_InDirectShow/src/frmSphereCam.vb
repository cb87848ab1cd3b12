''' <summary>
''' The properties window of a sphere camera: a message box that clsDx hides until it sets ExitAktiv.
''' </summary>
Friend Class frmSphereCam
    Inherits TB_Interface.frmMessageBox

    Public Sub New(ByVal CameraIndex As Integer)
    End Sub

End Class
