' Stand-in for SMath Studio's plug-in API, the program that loads this plug-in: only the types that
' ExcelPlugin.vb and the example host use. SMath Studio itself is not here.
Namespace Manager
    Public Interface IPluginBase
        Inherits IDisposable
        ReadOnly Property Dependences As AssemblyInfo()
        Sub Initialize()
    End Interface

    Public Interface IPluginHandleEvaluation
        Inherits IPluginBase
        ReadOnly Property TermsHandled As Math.TermInfo()
    End Interface

    Public Class AssemblyInfo
        Public Sub New(title As String, version As Version, guid As Guid)
            Me.Title = title
            Me.Version = version
            Me.Guid = guid
        End Sub

        Public ReadOnly Property Title As String
        Public ReadOnly Property Version As Version
        Public ReadOnly Property Guid As Guid
    End Class

    Public Class GlobalParams
        Public Shared DecimalSymbol As Char = "."c
    End Class
End Namespace

Namespace Math
    Public Interface IPluginLowLevelEvaluation
        Inherits Manager.IPluginBase
        Function ExpressionEvaluation(root As Term, args As Term()(), ByRef store As Store, ByRef result As Term()) As Boolean
    End Interface

    Public Enum TermType
        Operand
        [Operator]
        [Function]
    End Enum

    Public Enum FunctionSections
        Unknown
    End Enum

    Public Class ArgumentInfo
    End Class

    ' One element of an expression in postfix order: a function or operator follows its ChildCount
    ' arguments.
    Public Class Term
        Public Sub New(text As String, type As TermType, childCount As Integer)
            Me.Text = text
            Me.Type = type
            Me.ChildCount = childCount
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Type As TermType
        Public ReadOnly Property ChildCount As Integer
    End Class

    Public Class TermInfo
        Public Sub New(text As String, type As TermType, description As String, section As FunctionSections, visible As Boolean, arguments As ArgumentInfo())
            Me.Text = text
            Me.Description = description
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Description As String
    End Class

    ' The worksheet's variables: each name with its value's terms.
    Public Class Store
        Inherits Dictionary(Of String, Term())
    End Class
End Namespace

Namespace Math.FunctionsOperatorsAssignments
    Public Class Functions
        Public Const Mat As String = "mat"
    End Class
End Namespace
