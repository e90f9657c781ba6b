Option Explicit On
Option Strict On
Public Class Busy_Box

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf wird vom Windows Form-Designer benötigt.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent() - Aufruf hinzu.

    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Label1.Text = "Stop Upload - Reset the TA125"
        ' Only raises the shared stop flag in TL_Mainform; nothing else happens in this handler.
        TL_Mainform.StopBefehl = True
    End Sub

End Class
