' Stand-in for the CAD system's NXOpen API: parts, their expressions and the session's part
' collection, kept in a folder database in place of the CAD system's parts database.
' The database is the folder named by the environment variable PDM_DB_DIR. Part @DB/<item>/<rev>
' is the text file <item>/<rev>.txt in it; each line is either "component @DB/<item>/<rev>" (a
' child component) or "<expression name>=<right-hand side>", the right-hand side as written.
Public Class NXObject
End Class

Public Class BasePart
    Inherits NXObject

    Public Enum CloseModified
        CloseModified
    End Enum
End Class

Public Class Part
    Inherits BasePart

    Friend ReadOnly Name As String
    Friend ReadOnly Children As New List(Of Part)
    Friend Loaded As Boolean

    Public ReadOnly Property Expressions As New ExpressionCollection
    Public ReadOnly Property UnitCollection As New UnitCollection
    Public ReadOnly Property ComponentAssembly As Assemblies.ComponentAssembly

    Friend Sub New(ByVal name As String)
        Me.Name = name
        ComponentAssembly = New Assemblies.ComponentAssembly(Me)
    End Sub

    Public Sub LoadThisPartFully()
        Loaded = True
    End Sub

    Friend Shared Function FileOf(ByVal name As String) As String
        If Not name.StartsWith("@DB/") Then Throw New ArgumentException("Not a database part name: " & name)
        Return IO.Path.Combine(Environment.GetEnvironmentVariable("PDM_DB_DIR"), name.Substring(4) & ".txt")
    End Function

    ''' <summary>Writes the part back to its file, components first.</summary>
    Friend Sub Save()
        Dim lines = Children.Select(Function(c) "component " & c.Name).Concat(
            Expressions.All.Select(Function(e) e.Name & "=" & e.RightHandSide))
        IO.File.WriteAllLines(FileOf(Name), lines)
    End Sub
End Class

Public Class PartLoadStatus
    Public Sub Dispose()
    End Sub
End Class

Public Enum DisplayPartOption
    AllowAdditional
End Enum

Public Enum PartDisplayPartWorkPartOption
    UseLast
End Enum

Public Class PartCollection
    Public Enum SdpsStatus
        Success
    End Enum

    ' Every part read from the database since the last CloseAll, loaded or not.
    Private ReadOnly known As New Dictionary(Of String, Part)

    Public ReadOnly Property Work As Part
    Public ReadOnly Property Display As Part

    Public Sub SetNonmasterSeedPartData(ByVal name As String)
    End Sub

    ''' <summary>Reads the part and its structure at every depth, loads the part alone and
    ''' displays it.</summary>
    Public Function OpenBaseDisplay(ByVal name As String, ByRef loadStatus As PartLoadStatus) As BasePart
        Dim part = Read(name)
        part.LoadThisPartFully()
        SetActiveDisplay(part, DisplayPartOption.AllowAdditional, PartDisplayPartWorkPartOption.UseLast, loadStatus)
        Return part
    End Function

    Private Function Read(ByVal name As String) As Part
        Dim result As Part = Nothing
        If known.TryGetValue(name, result) Then Return result
        Dim lines = IO.File.ReadAllLines(Part.FileOf(name))
        result = New Part(name)
        known(name) = result
        For Each line In lines
            If line.StartsWith("component ") Then
                result.Children.Add(Read(line.Substring(10).Trim()))
            ElseIf line.Contains("=") Then
                Dim nameAndValue = line.Split("="c, 2)
                result.Expressions.Add(nameAndValue(0), nameAndValue(1))
            End If
        Next
        Return result
    End Function

    ''' <summary>Finds a part that is loaded in the session.</summary>
    Public Function FindObject(ByVal name As String) As BasePart
        Dim part As Part = Nothing
        If known.TryGetValue(name, part) AndAlso part.Loaded Then Return part
        Throw New ArgumentException("Part not loaded: " & name)
    End Function

    Public Function SetActiveDisplay(ByVal part As Part, ByVal displayOption As DisplayPartOption,
                                     ByVal workOption As PartDisplayPartWorkPartOption,
                                     ByRef loadStatus As PartLoadStatus) As SdpsStatus
        _Display = part
        _Work = part
        loadStatus = New PartLoadStatus
        Return SdpsStatus.Success
    End Function

    ''' <summary>Drops every part from the session; edits not committed are lost.</summary>
    Public Sub CloseAll(ByVal close As BasePart.CloseModified, ByVal responses As Object)
        known.Clear()
        _Display = Nothing
        _Work = Nothing
    End Sub
End Class

Public Class Expression
    Inherits NXObject

    Friend ReadOnly Name As String
    Private text As String

    Friend Sub New(ByVal name As String, ByVal rightHandSide As String)
        Me.Name = name
        text = rightHandSide
    End Sub

    Public Property RightHandSide As String
        Get
            Return text
        End Get
        Friend Set(ByVal value As String)
            text = value
        End Set
    End Property
End Class

Public Class ExpressionCollection
    Friend ReadOnly All As New List(Of Expression)

    Friend Sub Add(ByVal name As String, ByVal rightHandSide As String)
        All.Add(New Expression(name, rightHandSide))
    End Sub

    Public Function FindObject(ByVal name As String) As Expression
        Dim found = All.Find(Function(e) e.Name = name)
        If found Is Nothing Then Throw New ArgumentException("No expression named " & name)
        Return found
    End Function

    Public Sub EditExpression(ByVal expression As Expression, ByVal rightHandSide As String)
        expression.RightHandSide = rightHandSide
    End Sub

    Public Sub EditExpressionWithUnits(ByVal expression As Expression, ByVal unit As Unit, ByVal rightHandSide As String)
        expression.RightHandSide = rightHandSide
    End Sub
End Class

Public Class Unit
    Inherits NXObject
End Class

Public Class UnitCollection
    ' The length unit of a metric part.
    Private ReadOnly milliMeter As New Unit

    Public Function FindObject(ByVal name As String) As Unit
        If name <> "MilliMeter" Then Throw New ArgumentException("No unit named " & name)
        Return milliMeter
    End Function
End Class
