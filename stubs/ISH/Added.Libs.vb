' Stand-in for the host's graphic objects (ISH.ISH2DEngine.ISHGraphObjects): the placed block
' (group) that a symbol palette item of Markup.Core stands for.
Namespace ISH.ISH2DEngine.ISHGraphObjects

    Public Class ISHGGroupInstance
        Inherits ISHGBase

        ''' <param name="owner">The object whose drawing the block is placed in, if any.</param>
        Public Sub New(id As String, blockName As String, owner As ISHGBase)
            MyBase.New(owner?.Document, id)
            Me.BlockName = blockName
        End Sub

        Public ReadOnly Property BlockName As String

    End Class

End Namespace
