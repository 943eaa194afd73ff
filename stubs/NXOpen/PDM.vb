' Stand-in for the CAD system's NXOpen API: saving to the parts database. Commit writes the
' display part back to its file in the folder database.
Namespace PDM
    Public Class PdmSession
        Public Function CreateSmartSaveContext(ByVal saveType As SmartSaveBuilder.SaveType) As SmartSaveContext
            Return New SmartSaveContext(saveType)
        End Function

        Public Function CreateSmartSaveBuilderWithContext(ByVal context As SmartSaveContext) As SmartSaveBuilder
            Return New SmartSaveBuilder(context)
        End Function
    End Class

    Public Class SmartSaveContext
        Friend ReadOnly SaveType As SmartSaveBuilder.SaveType

        Friend Sub New(ByVal saveType As SmartSaveBuilder.SaveType)
            Me.SaveType = saveType
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class SmartSaveObject
        Friend ReadOnly Part As Part

        Friend Sub New(ByVal part As Part)
            Me.Part = part
        End Sub
    End Class

    Public Class ErrorMessageHandler
    End Class

    Public Class SmartSaveBuilder
        Public Enum SaveType
            DisplayPart
        End Enum

        ' The objects to save, taken when the builder is made.
        Private ReadOnly objects() As SmartSaveObject

        Friend Sub New(ByVal context As SmartSaveContext)
            If context.SaveType = SaveType.DisplayPart Then objects = {New SmartSaveObject(Session.GetSession().Parts.Display)}
        End Sub

        Public Sub GetSmartSaveObjects(ByRef saveObjects() As SmartSaveObject)
            saveObjects = objects
        End Sub

        ''' <summary>
        ''' Checks nothing in this stub, so Commit runs without validation, whereas in NXOpen this
        ''' call validates the save objects before Commit.
        ''' </summary>
        Public Sub ValidateSmartSaveObjects()
        End Sub

        Public Function GetErrorMessageHandler(ByVal refresh As Boolean) As ErrorMessageHandler
            Return New ErrorMessageHandler
        End Function

        Public Function Commit() As NXObject
            For Each saveObject In objects
                saveObject.Part.Save()
            Next
            Return Nothing
        End Function

        Public Sub Destroy()
        End Sub
    End Class
End Namespace
