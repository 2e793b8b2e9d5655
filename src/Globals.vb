''' <summary>
''' Holds the add-in instance and the application factory as write-once shared slots, and builds the
''' ribbon collection lazily from that factory. ThisAddIn's constructor sets Factory first, and
''' Initialize sets ThisAddIn afterward. A second non-Nothing assignment to either slot throws
''' NotSupportedException. Ribbons reads _factory on first access, so it needs Factory to be set
''' already, and every later read returns the same collection. DesignTimeConstants holds type-name
''' strings that name the ribbon designer and serializer classes.
''' </summary>
<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0")>  _
Friend NotInheritable Class Globals
    
    Private Shared _ThisAddIn As ThisAddIn
    
    Private Shared _factory As Global.Microsoft.Office.Tools.Word.ApplicationFactory
    
    Private Shared _ThisRibbonCollection As ThisRibbonCollection
    
    ''' <summary>
    ''' The private constructor stops the class from being instantiated, so its state is reached
    ''' only through the shared properties.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub
    
    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set
            ' A value is accepted only while the slot is empty, so the instance registered by
            ' Initialize cannot be swapped later. Assigning Nothing to an empty slot leaves it
            ' empty, and a later set still succeeds.
            If (_ThisAddIn Is Nothing) Then
                _ThisAddIn = value
            Else
                Throw New Global.System.NotSupportedException
            End If
        End Set
    End Property
    
    Friend Shared Property Factory() As Global.Microsoft.Office.Tools.Word.ApplicationFactory
        Get
            Return _factory
        End Get
        Set
            ' Same write-once rule as ThisAddIn: the factory passed to the add-in constructor
            ' stays fixed for the whole load.
            If (_factory Is Nothing) Then
                _factory = value
            Else
                Throw New Global.System.NotSupportedException
            End If
        End Set
    End Property
    
    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            If (_ThisRibbonCollection Is Nothing) Then
                ' The collection is created on the first read. If Factory has not been assigned
                ' yet, _factory is Nothing and this line throws NullReferenceException.
                _ThisRibbonCollection = New ThisRibbonCollection(_factory.GetRibbonFactory)
            End If
            Return _ThisRibbonCollection
        End Get
    End Property
End Class

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "18.0.0.0")>  _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Global.Microsoft.Office.Tools.Ribbon.RibbonCollectionBase
    
    Friend Sub New(ByVal factory As Global.Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class

Friend Module DesignTimeConstants
    Public Const RibbonTypeSerializer As String = "Microsoft.VisualStudio.Tools.Office.Ribbon.Serialization.RibbonTypeCodeDomSerializer, Microsoft.VisualStudio.Tools.Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"
    Public Const RibbonBaseTypeSerializer As String = "System.ComponentModel.Design.Serialization.TypeCodeDomSerializer, System.Design"
    Public Const RibbonDesigner As String = "Microsoft.VisualStudio.Tools.Office.Ribbon.Design.RibbonDesigner, Microsoft.VisualStudio.Tools.Office.Designer, Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"
End Module
