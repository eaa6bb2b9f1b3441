' Stands in for Windows Installer's call of the custom action when a setup finishes:
' it hands the install folder (first argument) to Installer1 as the context parameter
' "name", then calls Install and Commit with one state dictionary.
Imports System.Configuration.Install
Imports PostInstaller

Public Module SetupHost
    Sub Main(ByVal args As String())
        Dim installer As New Installer1()
        installer.Context = New InstallContext()
        installer.Context.Parameters("name") = args(0)
        Dim state As New Hashtable()
        installer.Install(state)
        installer.Commit(state)
    End Sub
End Module
