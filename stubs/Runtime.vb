' Stand-in for AutoCAD's run-time API (Autodesk.AutoCAD.Runtime, Geometry, PlottingServices): only
' the members the plug-in and the host program use, named as AutoCAD names them.
Namespace Autodesk.AutoCAD.Runtime
    ''' <summary>What NETLOAD creates and starts in a loaded assembly.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Session = &H200000
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    ''' <summary>The error the database and the editor throw.</summary>
    Public Class Exception
        Inherits System.Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>The run-time class of a database object; only its DXF name is read.</summary>
    Public Class RXClass
        Public ReadOnly Property DxfName As String
        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    <Serializable>
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.PlottingServices
    ''' <summary>Only named by a field of the plug-in; plotting is not stood in for.</summary>
    Public Class PlotReactorManager
    End Class
End Namespace
