' Stand-in for Add-in Express (AddinExpress.MSO), the commercial framework through which Excel loads
' the add-in as a COM add-in; neither it nor COM can be had here. It holds the members that
' AddinModule uses. Registering writes what Excel reads to load an add-in; the host example
' (stubs/ExcelHost) plays Excel: it hands the module its application, shows the ribbon controls
' that the module's container holds and raises a button's click.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace AddinExpress.MSO

    Public Enum ADXOfficeHostApp
        ohaExcel = 1
    End Enum

    Public Enum ADXRibbons
        msrExcelWorkbook = 1
    End Enum

    Public Enum ADXRibbonXControlSize
        RibbonControlSizeRegular
        RibbonControlSizeLarge
    End Enum

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    Public Class ADXAddinModule
        Inherits Component

        ''' <summary>Where Excel looks for the COM add-ins that it loads, one key a ProgId.</summary>
        Public Const ExcelAddinsKey As String = "Software\Microsoft\Office\Excel\Addins"

        Private Shared _currentInstance As ADXAddinModule

        Public Sub New()
            _currentInstance = Me
        End Sub

        ''' <summary>The module loaded last.</summary>
        Public Shared ReadOnly Property CurrentInstance As ADXAddinModule
            Get
                Return _currentInstance
            End Get
        End Property

        ''' <summary>The host's application object, handed in by the host when it loads the module.</summary>
        Public Property HostApplication As Object
        Public Property AddinName As String
        Public Property SupportedApps As ADXOfficeHostApp

        ''' <summary>Holds the module's ribbon controls, which the host shows.</summary>
        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        ''' <summary>The host draws the ribbon from the container each time, so there is nothing to remove here.</summary>
        Public Overridable Sub UninstallControls()
        End Sub

        ''' <summary>Makes Excel load the add-in at start (LoadBehavior 3).</summary>
        Public Shared Sub ADXRegister(ByVal t As Type)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(ExcelAddinsKey & "\" & Marshal.GenerateProgIdForType(t))
                key.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)
            End Using
        End Sub

        Public Shared Sub ADXUnregister(ByVal t As Type)
            Registry.CurrentUser.DeleteSubKeyTree(ExcelAddinsKey & "\" & Marshal.GenerateProgIdForType(t), False)
        End Sub
    End Class

    Public MustInherit Class RibbonItem
        Inherits Component

        Protected Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Caption As String
        Public Property Id As String
        Public Property Ribbons As ADXRibbons
    End Class

    Public Class ADXRibbonTab
        Inherits RibbonItem

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub

        ''' <summary>The built-in tab that the controls go on ("TabData" is Excel's Data tab).</summary>
        Public Property IdMso As String
        Public ReadOnly Property Controls As New List(Of Component)
    End Class

    Public Class ADXRibbonGroup
        Inherits RibbonItem

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property InsertBeforeIdMso As String
        Public Property ImageTransparentColor As Drawing.Color
        Public ReadOnly Property Controls As New List(Of Component)
    End Class

    Public Class ADXRibbonButton
        Inherits RibbonItem
        Implements IRibbonControl

        Public Event OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean)

        Public Sub New(ByVal container As IContainer)
            MyBase.New(container)
        End Sub

        Public Property Image As Integer
        Public Property ImageList As Windows.Forms.ImageList
        Public Property ImageTransparentColor As Drawing.Color
        Public Property Size As ADXRibbonXControlSize

        Private ReadOnly Property IRibbonControl_Id As String Implements IRibbonControl.Id
            Get
                Return Id
            End Get
        End Property

        ''' <summary>What the host calls when the user clicks the button on its ribbon.</summary>
        Public Sub PerformClick()
            RaiseEvent OnClick(Me, Me, False)
        End Sub
    End Class

End Namespace
