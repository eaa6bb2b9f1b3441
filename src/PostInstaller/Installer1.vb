Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO

Namespace PostInstaller
<RunInstaller(True)> Public Class Installer1
    Inherits Installer

    'Installer overrides to run some post build processing for intergration releases.
    'This will place APL files for run setup into AutoRun folder (version dependent)

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base Dispose runs even if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub

    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand)> _
    Public Overrides Sub Commit(ByVal savedState As IDictionary)

        'This procedure creates the Commit event for the installer. This will occur
        'after the installation is complete.

        MyBase.Commit(savedState)

        ' The first failure skips every later step, but folders already created stay in place.
        Try
            'Setup the apl data file locations
            If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\APLPressure\Inbox\") Then
                ' CreateDirectory also creates the missing APLPressure parent folder.
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\APLPressure\Inbox\")
            End If
            If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\APLPressure\Processed\") Then
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\APLPressure\Processed\")
            End If
            If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\APLPressure\Failed\") Then
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\APLPressure\Failed\")
            End If

            'Copy apl files into inbox folder
            Dim apls As String()
            ' Nothing or a missing folder makes GetFiles throw; the Catch below swallows it, so no
            ' files are copied.
            Dim instDir As String = Context.Parameters("name")
            apls = Directory.GetFiles(instDir, "*.apl")
            ' The Data Files subfolder is searched only when the install folder itself holds no
            ' .apl files, never both.
            If apls.Count = 0 Then
                apls = Directory.GetFiles(instDir & "\Data Files\", "*.apl")
            End If
            For Each apl As String In apls
                ' Overwrite is on, so a reinstall replaces inbox files of the same name.
                File.Copy(apl, Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\APLPressure\Inbox\" & Path.GetFileName(apl), True)
            Next
        Catch ex As Exception
            'Ignore any errors
        End Try
    End Sub

End Class
End Namespace
