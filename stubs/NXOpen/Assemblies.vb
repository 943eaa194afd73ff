' Stand-in for the CAD system's NXOpen API: the assembly structure of a part of the folder
' database. A part's components are its "component" lines; OpenComponents loads them.
Namespace Assemblies
    Public Class Component
        Inherits NXObject

        Public ReadOnly Property OwningPart As Part
        Public ReadOnly Property Prototype As BasePart

        Friend Sub New(ByVal owningPart As Part, ByVal prototype As Part)
            _OwningPart = owningPart
            _Prototype = prototype
        End Sub

        Public Function GetChildren() As Component()
            Dim part As Part = Prototype
            Return part.Children.Select(Function(child) New Component(part, child)).ToArray()
        End Function
    End Class

    Public Class ComponentAssembly
        Public Enum OpenOption
            ComponentOnly
        End Enum

        Public Enum OpenComponentStatus
            Succeeded
        End Enum

        Private ReadOnly part As Part

        Friend Sub New(ByVal part As Part)
            Me.part = part
        End Sub

        ''' <summary>The part itself as root component; Nothing for a part with no components.</summary>
        Public ReadOnly Property RootComponent As Component
            Get
                If part.Children.Count = 0 Then Return Nothing
                Return New Component(part, part)
            End Get
        End Property

        Public Function OpenComponents(ByVal openOption As OpenOption, ByVal components() As Component,
                                       ByRef status() As OpenComponentStatus) As PartLoadStatus
            For Each component In components
                CType(component.Prototype, Part).LoadThisPartFully()
            Next
            status = New OpenComponentStatus(components.Length - 1) {}
            Return New PartLoadStatus
        End Function
    End Class
End Namespace
