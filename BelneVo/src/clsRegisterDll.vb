' Commit raises BeforeCommit before the base commit and AfterCommit after it. The constructor
' wires both events to private handlers, so raising them runs SaveRegASMPath again; the
' SaveRegASMPathDone flag makes those repeat calls do nothing. All overrides swallow errors, so a
' failed registry write never stops an installer phase.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports Microsoft.Win32

''' <summary>
''' Installer that writes the folder of the running .NET runtime to HKLM\Software\Selravio as
''' RegASMPath. Every phase calls SaveRegASMPath, and each instance writes at most once.
''' </summary>
<RunInstaller(True), ComClass()>
Public Class clsRegisterDll
    Inherits Installer
    Private components As System.ComponentModel.IContainer
    Public Event BeforeCommit As InstallEventHandler
    Public Event AfterCommit As InstallEventHandler
    ''' <summary>
    ''' Holds "true" once a write has been attempted. It is set before the registry calls, so a
    ''' write that fails is not retried by later phases.
    ''' </summary>
    Private SaveRegASMPathDone As String = ""

    ''' <summary>
    ''' Filled at construction with the runtime folder; SaveRegASMPath queries it again only if it
    ''' is empty.
    ''' </summary>
    Private regasmPath As String = System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        AddHandler BeforeCommit, AddressOf Me.BeforeCommitHandler
        AddHandler AfterCommit, AddressOf Me.AfterCommitHandler
        ' The value is therefore written as soon as the installer is constructed, before any phase
        ' runs.
        SaveRegASMPath()
        Err.Clear()
    End Sub
    Private Sub SaveRegASMPath()
        On Error Resume Next
        If regasmPath = "" Then
            regasmPath = System.Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory
        End If
        If regasmPath <> "" And SaveRegASMPathDone <> "true" Then
            SaveRegASMPathDone = "true"
            ' Guarantees a trailing backslash: "C:\Runtime" is stored as "C:\Runtime\".
            If Right$(regasmPath, 1) <> "\" Then
                regasmPath = regasmPath & "\"
            End If
            ' OpenSubKey returns Nothing when the key does not exist. The calls after it then
            ' raise errors that On Error Resume Next skips, so nothing is stored.
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Selravio", True)
            key.SetValue("RegASMPath", regasmPath)
            key.Close()
        End If
        Err.Clear()
    End Sub
    Public Overrides Sub Install(ByVal savedState As System.Collections.IDictionary)
        On Error Resume Next
        MyBase.Install(savedState)
        SaveRegASMPath()
        Err.Clear()
    End Sub
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        On Error Resume Next
        ' Order: BeforeCommit, then the base commit, then AfterCommit.
        OnBeforeCommit(savedState)
        MyBase.Commit(savedState)
        OnAfterCommit(savedState)

        SaveRegASMPath()
        Err.Clear()
    End Sub
    Public Overrides Sub Rollback(ByVal savedState As System.Collections.IDictionary)
        On Error Resume Next
        MyBase.Rollback(savedState)
        SaveRegASMPath()
        Err.Clear()
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        On Error Resume Next
        MyBase.Uninstall(savedState)
        SaveRegASMPath()
        Err.Clear()
    End Sub

    Protected Overridable Sub OnBeforeCommit(ByVal savedState As System.Collections.IDictionary)
        On Error Resume Next
        RaiseEvent BeforeCommit(Me, New InstallEventArgs(savedState))
        SaveRegASMPath()
        Err.Clear()
    End Sub

    Protected Overridable Sub OnAfterCommit(ByVal savedState As System.Collections.IDictionary)
        On Error Resume Next
        ' AfterCommit receives event arguments without the saved state, unlike BeforeCommit.
        RaiseEvent AfterCommit(Me, New InstallEventArgs())
        SaveRegASMPath()
        Err.Clear()
    End Sub

    Private Sub BeforeCommitHandler(ByVal sender As Object, ByVal e As InstallEventArgs)
        On Error Resume Next
        SaveRegASMPath()
        Err.Clear()
    End Sub

    Private Sub AfterCommitHandler(ByVal sender As Object, ByVal e As InstallEventArgs)
        On Error Resume Next
        SaveRegASMPath()
        Err.Clear()
    End Sub
End Class
