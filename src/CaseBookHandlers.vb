Imports System.IO

Partial Friend Class CaseBook

    ''' <summary>
    ''' The rows of a table that PostFillCallback hands to the engine's thread for FillTableRows.
    ''' </summary>
    Friend Class PostState
        Friend Property Owner As CaseBook
        Friend Property Table As XlTable
        Friend Property TabStyle As CESEnum_TabStyle
        Friend Property StartRow As Integer
        Friend Property EndRow As Integer

        ''' <summary>
        ''' Fills the rows; state is the callback's argument, which carries nothing.
        ''' </summary>
        Friend Sub InvokeSave(ByVal state As Object)
            Owner.FillTableRows(Table, TabStyle, StartRow, EndRow)
        End Sub
    End Class

    ''' <summary>
    ''' Binds the file properties of a link field again when the linked file changes (WatchLinkFile).
    ''' </summary>
    Friend Class FileWatchHandler
        Friend Property Owner As CaseBook
        Friend Property Field As XlField

        ''' <summary>
        ''' The watcher raises this on a pool thread: the refresh runs on the engine's thread.
        ''' </summary>
        Friend Sub OnFileChanged(ByVal sender As Object, ByVal e As FileSystemEventArgs)
            Dim path As String = e.FullPath
            SharedState.XlMain.Invoke(Sub() Owner.RefreshLinkedCells(Field, path), Nothing, True)
        End Sub
    End Class

End Class
