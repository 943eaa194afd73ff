' Stand-in for the CAD system's NXOpen API: the session that runs the journal. It holds the parts
' of the folder database named by PDM_DB_DIR (see PartCollection); undo marks, preferences and
' updates are plain.
Public Class Session
    Public Enum MarkVisibility
        Invisible
        Visible
    End Enum

    Public Enum UndoMarkId
        None
    End Enum

    Private Shared ReadOnly theSession As New Session
    Private lastMark As Integer

    Public ReadOnly Property LogFile As New LogFile
    Public ReadOnly Property Parts As New PartCollection
    Public ReadOnly Property Preferences As New Preferences
    Public ReadOnly Property UpdateManager As New UpdateManager
    Public ReadOnly Property PdmSession As New PDM.PdmSession

    Public Shared Function GetSession() As Session
        Return theSession
    End Function

    Public Function SetUndoMark(ByVal visibility As MarkVisibility, ByVal name As String) As UndoMarkId
        lastMark += 1
        Return CType(lastMark, UndoMarkId)
    End Function

    Public Sub SetUndoMarkName(ByVal mark As UndoMarkId, ByVal name As String)
    End Sub

    Public Sub DeleteUndoMark(ByVal mark As UndoMarkId, ByVal name As String)
    End Sub

    Public Sub ApplicationSwitchImmediate(ByVal application As String)
    End Sub
End Class

Public Class LogFile
    Public Sub WriteLine(ByVal line As String)
        Console.WriteLine(line)
    End Sub
End Class

Public Class Preferences
    Public ReadOnly Property Modeling As New ModelingPreferences
End Class

Public Class ModelingPreferences
    Public Property UpdatePending As Boolean
End Class

Public Class UpdateManager
    Public Property InterpartDelay As Boolean

    Public Sub MakeUpToDate(ByVal objects() As NXObject, ByVal mark As Session.UndoMarkId)
    End Sub

    ''' <returns>The number of update errors.</returns>
    Public Function DoUpdate(ByVal mark As Session.UndoMarkId) As Integer
        Return 0
    End Function
End Class
