Partial Public Class CASTesterDemoInstaller

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents ClientLicense1 As Ralnorix.MachineLicense.ClientLicense
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ClientLicense1 = New Ralnorix.MachineLicense.ClientLicense(Me.components)
        Me.ClientLicense1.ApplicationName = Nothing
        Me.ClientLicense1.CustomData = Nothing
        Me.ClientLicense1.DemoExpiration = 30
        Me.ClientLicense1.LicenseServers = Nothing
        Me.ClientLicense1.PublicKey = Nothing
        Me.ClientLicense1.ResourceName = "CASTester10"
        '
        'CASTesterDemoInstaller
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 273)
        Me.Name = "CASTesterDemoInstaller"
        Me.Text = "CAS/Tester Demo Installer"

    End Sub

End Class
