''' <summary>
''' Calls Windows Forms' DoEvents, which processes all window messages waiting in the queue.
''' </summary>
Public Module GenSystem

    Public Sub DoEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Module
