''' <summary>
''' Contract for a completer that either inserts the chosen member-list word or shows the list.
''' </summary>
Friend Interface IISenseCompleter


    Sub CompleteWord(offset As Integer, length As Integer)

    Sub Show()

End Interface
