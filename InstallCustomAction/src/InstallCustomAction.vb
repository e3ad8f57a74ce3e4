' After installation, writes an add-in manifest into each year-numbered folder under
' REVtoWIN.bundle in the user's roaming application data. It starts at 2025 and stops at the first
' year whose folder is missing. The designer container is created in the constructor and released
' in Dispose. Errors are swallowed, so installation still succeeds if no manifest is written.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO

<RunInstaller(True)> Public Class InstallCustomAction

    Inherits Installer

    'Installer 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The container is only released on explicit disposal, not on the finalizer path.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為元件設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為元件設計工具的必要程序
    '可以使用元件設計工具進行修改。
    '請勿使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub


    '-----------CODE FOR UPDATING THE ADDINS--------------

    Protected Overrides Sub OnAfterInstall(ByVal savedState As System.Collections.IDictionary)

        ' The base call comes first, so AfterInstall handlers run before any manifest is written.
        MyBase.OnAfterInstall(savedState)

        Try
            ' Years must be contiguous: with folders 2025 and 2027 but no 2026, only 2025 gets a
            ' manifest.
            For i As Integer = 2025 To 2099 Step 1
                Dim oBundlesFolder As String = Environ("APPDATA") & "\Autodesk\ApplicationPlugins\REVtoWIN.bundle\" & i
                Dim oAddinFile As String = oBundlesFolder & "\AlvoZo.addin"
                If Directory.Exists(oBundlesFolder) = True Then
                    ' This replaces any existing AlvoZo.addin, and the default UTF-8 encoding
                    ' matches the XML declaration.
                    Dim sw As New StreamWriter(oAddinFile)
                    Dim xmlDoc As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine & _
                    "<RevitAddIns>" & vbNewLine & _
                    " <AddIn Type=""Application"">" & vbNewLine & _
                    "  <Name>AlvoZo for Revit</Name>" & vbNewLine & _
                    "  <Assembly>" & oBundlesFolder & "\AlvoZo\Contents\REV2WIN.dll</Assembly>" & vbNewLine & _
                    "  <AddInId>94bc2dbd-541b-4665-9a92-dda4f12bdb63</AddInId>" & vbNewLine & _
                    "  <FullClassName>AlvoZo.Ribbon</FullClassName>" & vbNewLine & _
                    "  <VendorId>AlvoZo</VendorId>" & vbNewLine & _
                    "  <VendorDescription>AlvoZo for Revit</VendorDescription>" & vbNewLine & _
                    " </AddIn>" & vbNewLine & _
                    "</RevitAddIns>"
                    sw.Write(xmlDoc)
                    sw.Close()
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

End Class
