Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' Installs the service to run as LocalSystem and start automatically, via InitializeComponent.
''' </summary>
Public Class ProjectInstaller
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

End Class
