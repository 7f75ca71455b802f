' Stand-in for the reaction drawing editor's options: the dialog settings the app keeps.
Namespace BririVel.BririVelDraw
    Public Class EditorOptions
        Public Enum SketchConditions
            None
            ''' <summary>A sketch needs one reactant and one product.</summary>
            ReactantAndProduct
        End Enum

        ''' <summary>Dialog's top-left corner on screen; (0,0) = centred on its owner.</summary>
        Public Property DialogPosition As System.Drawing.Point
        ''' <summary>Dialog's size; empty = sized to its content.</summary>
        Public Property DialogSize As System.Drawing.Size
        Public Property DialogIsMaximized As Boolean
        Public Property LastOpenFilePath As String = ""
        Public Property LastSaveFilePath As String = ""
        Public Property LastSequenceStructPaneHeight As Double
        Public Property SketchValidation As SketchConditions = SketchConditions.ReactantAndProduct
    End Class
End Namespace
