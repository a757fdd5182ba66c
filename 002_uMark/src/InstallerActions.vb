Imports System.ComponentModel
Imports System.ComponentModel.Component
Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) lets the install tools find and run this class. It opens web pages after
''' install and uninstall, and removes OutputSettings.xml before uninstall.
''' </summary>
<RunInstaller(True)> Public Class InstallerActions
    Inherits System.Configuration.Install.Installer

    'Eine überschreibende Methode von "Dispose", um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso (Not components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Komponenten-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Komponenten-Designer erforderlich.
    'Sie kann mit dem Komponenten-Designer modifiziert werden.  
    'Das manuelle Anpassen mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Public Sub New()

        MyBase.New()

        'Diese Methode ist für den Designer erforderlich.
        InitializeComponent()

    End Sub


    Private Sub InstallerActions_AfterInstall(sender As Object, e As InstallEventArgs) Handles Me.AfterInstall
        ' Process.Start with a URL opens it through the shell's default handler.
        System.Diagnostics.Process.Start("http://www.landaren.example/Products/uMark/AfterInstall.aspx")
    End Sub

    Private Sub InstallerActions_AfterUninstall(sender As Object, e As InstallEventArgs) Handles Me.AfterUninstall
        System.Diagnostics.Process.Start("http://www.landaren.example/Products/uMark/Uninstall.aspx")
    End Sub


    Private Sub InstallerActions_BeforeUninstall(sender As Object, e As InstallEventArgs) Handles Me.BeforeUninstall
        Dim assemblypath As String = Context.Parameters("AssemblyPath")
        assemblypath = assemblypath.Substring(0, assemblypath.LastIndexOf("\"))
        If System.IO.File.Exists(assemblypath + "\OutputSettings.xml") Then
            System.IO.File.Delete(assemblypath + "\OutputSettings.xml")
        End If
    End Sub
End Class
