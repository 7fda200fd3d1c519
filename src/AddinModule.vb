' Adds a large "Find and Color" button in a "Multi-Find" group on Excel's built-in Data tab,
' placed before the Sort & Filter group, and shows a find form when it is clicked. The constructor
' builds the ribbon controls in InitializeComponent, and each control is created with the
' components container, so Dispose releases them together. The COM registration hooks pass
' registration to Add-in Express. CurrentInstance and ExcelApp give other code typed access to the
' loaded module and to the Excel host.
Option Explicit On

Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Win32
Imports System.Reflection
Imports AddinExpress.MSO
''' <summary>
'''  Add-in Express Add-in Module
''' </summary>
<System.Runtime.InteropServices.GuidAttribute("366DF23C-B8D1-4842-AF5A-1F7B8F063FF0"), System.Runtime.InteropServices.ProgId("Excel_MultiFind.AddinModule")> _
Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    Private components As System.ComponentModel.IContainer
    Friend WithEvents AdxRibbonTab1 As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents AdxRibbonGroup1 As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents AdxRibbonButton1 As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList

    ''' <summary>
    ''' One form instance is created along with the module, and every button click shows this same
    ''' instance rather than a new one.
    ''' </summary>
    Dim frmFindAll As System.Windows.Forms.Form = New frmFindAll

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Please add any initialization code to the AddinInitialize event handler
    End Sub

    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base class is still disposed even if disposing the
        ' container throws.
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Required by the Add-in Express add-in module loader
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        ' Required by the Add-in Express add-in module loader
        If components Is Nothing Then components = New System.ComponentModel.Container
        GetContainer = components
    End Function

#Region " Add-in Express automatic code "
    ' Required by Add-in Express - do not modify
    ' the methods within this region
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
        Me.AdxRibbonTab1 = New AddinExpress.MSO.ADXRibbonTab(Me.components)
        Me.AdxRibbonGroup1 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
        Me.AdxRibbonButton1 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
        Me.ImageList2 = New System.Windows.Forms.ImageList(Me.components)
        '
        'AdxRibbonTab1
        '
        Me.AdxRibbonTab1.Caption = "AdxRibbonTab1"
        Me.AdxRibbonTab1.Controls.Add(Me.AdxRibbonGroup1)
        Me.AdxRibbonTab1.Id = "adxRibbonTab_d06416098ad542fb93b4cf62e838f859"
        Me.AdxRibbonTab1.IdMso = "TabData"
        Me.AdxRibbonTab1.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'AdxRibbonGroup1
        '
        Me.AdxRibbonGroup1.Caption = "Multi-Find"
        Me.AdxRibbonGroup1.Controls.Add(Me.AdxRibbonButton1)
        Me.AdxRibbonGroup1.Id = "adxRibbonGroup_a65867d10c5b4a999b0985c1fcf2b661"
        Me.AdxRibbonGroup1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonGroup1.InsertBeforeIdMso = "GroupSortFilter"
        Me.AdxRibbonGroup1.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        '
        'AdxRibbonButton1
        '
        Me.AdxRibbonButton1.Caption = "Find and Color"
        Me.AdxRibbonButton1.Id = "adxRibbonButton_2dc0050793224ff09461b1db1740e5c2"
        Me.AdxRibbonButton1.Image = 0
        Me.AdxRibbonButton1.ImageList = Me.ImageList2
        Me.AdxRibbonButton1.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.AdxRibbonButton1.Ribbons = AddinExpress.MSO.ADXRibbons.msrExcelWorkbook
        Me.AdxRibbonButton1.Size = AddinExpress.MSO.ADXRibbonXControlSize.RibbonControlSizeLarge
        '
        'ImageList2
        '
        Me.ImageList2.ImageStream = CType(resources.GetObject("ImageList2.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList2.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList2.Images.SetKeyName(0, "sheet-find.png")
        '
        'AddinModule
        '
        Me.AddinName = "Excel_MultiFind"
        Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel

    End Sub
#End Region

    ' Required by the Add-in Express add-in module template
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub AddinRegister(ByVal t As Type)
        ' This runs when the assembly is registered for COM, and it passes this class's type to
        ' Add-in Express to register the add-in.
        ADXAddinModule.ADXRegister(t)
    End Sub

    ' Required by the Add-in Express add-in module template
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
        ADXAddinModule.ADXUnregister(t)
    End Sub

    ' Required by the Add-in Express add-in module template
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

    ' Returns a reference to the module instance
    Public Shared ReadOnly Property CurrentInstance() As AddinModule
        Get
            ' Add-in Express tracks the loaded module as its base type, so the value is cast back
            ' to this class.
            CurrentInstance = CType(ADXAddinModule.CurrentInstance, AddinModule)
        End Get
    End Property

    ' Strongly typed wrapper around the HostApplication property    
    Public ReadOnly Property ExcelApp() As Excel._Application
        Get
            ' SupportedApps is set to Excel only, so the host object can be treated as the Excel
            ' application.
            ExcelApp = CType(HostApplication, Excel._Application)
        End Get
    End Property

    Private Sub AdxRibbonButton1_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton1.OnClick
        Try
            ' Because the instance is reused, a form that has been closed and disposed makes Show
            ' throw, and the catch below handles that.
            frmFindAll.Show()
        Catch ex As Exception
            ' Any failure to show the form becomes a message asking the user to reopen Excel
            ' instead of an unhandled exception in the host.
            MsgBox("Multifind is not Avaliable, Please try re-opening Excel...")
        End Try

    End Sub
End Class
