''' <summary>
''' Constructor calls the base constructor first, then InitializeComponent.
''' </summary>
Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
