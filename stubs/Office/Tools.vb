' Stand-in for Office's ribbon interfaces (Microsoft.Office.Core), the VSTO runtime
' (Microsoft.Office.Tools, .Tools.Word, .Tools.Ribbon) and its startup attribute. No registry serves
' them; the Word host (stubs/WordHost) plays the part that Office plays.

Namespace Microsoft.Office.Core
    ''' <summary>
    ''' Only msoFalse and msoTrue exist here; Office's MsoTriState also has msoCTrue,
    ''' msoTriStateToggle and msoTriStateMixed.
    ''' </summary>
    Public Enum MsoTriState
        msoFalse = 0
        msoTrue = -1
    End Enum

    ''' <summary>
    ''' Only two of Office's many shape types are defined, with the same values Office gives them.
    ''' </summary>
    Public Enum MsoShapeType
        msoEmbeddedOLEObject = 7
        msoPicture = 13
    End Enum

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub Invalidate()
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface
End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute
        Public ReadOnly Property Index As Integer
        Public Sub New(index As Integer)
            Me.Index = index
        End Sub
    End Class

    ''' <summary>What the host calls on the add-in it loads, in this order.</summary>
    Public Interface IEntryPoint
        Sub Initialize()
        Sub InitializeDataBindings()
        Sub FinishInitialization()
        Function RequestRibbon() As Microsoft.Office.Core.IRibbonExtensibility
        Sub OnShutdown()
    End Interface
End Namespace

Namespace Microsoft.Office.Tools
    ''' <summary>Cached-data host; this host keeps no cached data, so AddInBase.DataHost is Nothing.</summary>
    Public MustInherit Class CachedDataHost
        Public MustOverride ReadOnly Property IsCacheInitialized As Boolean
        Public MustOverride Sub FillCachedData(owner As Object)
        Public MustOverride Sub StartCaching(owner As Object, memberName As String)
        Public MustOverride Sub StopCaching(owner As Object, memberName As String)
        Public MustOverride Function IsCached(owner As Object, memberName As String) As Boolean
        Public MustOverride Function NeedsFill(owner As Object, memberName As String) As Boolean
    End Class

    ''' <summary>What the task-pane and smart-tag collections share: initialization and disposal.</summary>
    Public MustInherit Class InitializedCollection
        Implements IDisposable
        Public Sub BeginInit()
        End Sub
        Public Sub EndInit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Empty in this stub: Office's CustomTaskPaneCollection has Add, Remove, RemoveAt, Count and
    ''' an indexer, and none of them exist here.
    ''' </summary>
    Public Class CustomTaskPaneCollection
        Inherits InitializedCollection
    End Class

    Public Class SmartTagCollection
        Inherits InitializedCollection
    End Class

    Public MustInherit Class AddInBase
        Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint

        Private ReadOnly _serviceProvider As IServiceProvider
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(factory As Object, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            _serviceProvider = serviceProvider
        End Sub

        Protected ReadOnly Property DataHost As CachedDataHost
            Get
                Return Nothing
            End Get
        End Property

        Protected Function GetHostItem(Of T)(primaryType As Type, primaryCookie As String) As T
            Return CType(_serviceProvider.GetService(primaryType), T)
        End Function

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Protected Overridable Sub Initialize() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.Initialize
        End Sub

        Protected Overridable Sub InitializeDataBindings() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.InitializeDataBindings
        End Sub

        Protected Overridable Sub FinishInitialization() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.FinishInitialization
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
            Return Nothing
        End Function

        Private Function RequestRibbon() As Microsoft.Office.Core.IRibbonExtensibility Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.RequestRibbon
            Return CreateRibbonExtensibilityObject()
        End Function

        Protected Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown() Implements Microsoft.VisualStudio.Tools.Applications.Runtime.IEntryPoint.OnShutdown
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Ribbon
    Public Class RibbonFactory
    End Class

    Public MustInherit Class RibbonCollectionBase
        Protected Sub New(factory As RibbonFactory)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Word
    ''' <summary>The factory the host hands to the add-in's constructor.</summary>
    Public Class ApplicationFactory
        Private ReadOnly _ribbonFactory As New Microsoft.Office.Tools.Ribbon.RibbonFactory()

        Public Function GetRibbonFactory() As Microsoft.Office.Tools.Ribbon.RibbonFactory
            Return _ribbonFactory
        End Function

        Public Function CreateCustomTaskPaneCollection(host As Object, hostCookie As String, identifier As String, primaryCookie As String, owner As Object) As Microsoft.Office.Tools.CustomTaskPaneCollection
            Return New Microsoft.Office.Tools.CustomTaskPaneCollection()
        End Function

        Public Function CreateSmartTagCollection(host As Object, hostCookie As String, identifier As String, primaryCookie As String, owner As Object) As Microsoft.Office.Tools.SmartTagCollection
            Return New Microsoft.Office.Tools.SmartTagCollection()
        End Function
    End Class
End Namespace
