''' <summary>
''' Limits events to a sliding time window: insert records the current time, drops timestamps older
''' than the window and returns False once the remaining count reaches the limit. init must run
''' first, because it creates the list.
''' </summary>
Public Class ErrorStopper
    Private nb_events As Integer = 0
    Private nb_seconds As Integer = 0
    Private myStack As ArrayList

    Public Function insert() As Boolean
        Dim fret As Boolean = True
        Dim dtcur As Date = Nothing

        dtcur = Now()
        Dim deja As Date
        myStack.Add(dtcur)

        For i As Int32 = myStack.Count To 1 Step -1
            deja = CDate(myStack.Item(0))
            If (DateAdd(DateInterval.Second, nb_seconds, deja) < Now()) Then
                myStack.RemoveAt(0)
            End If
        Next
        ' The count includes the new entry, so with init(3, 60) the third call within 60 seconds
        ' returns False.
        If myStack.Count() >= nb_events Then
            fret = False
        End If

        insert = fret

    End Function 'insert

    Sub init(ByVal numberOfEvents As Integer, ByVal periodInSeconds As Integer)
        nb_events = numberOfEvents
        nb_seconds = periodInSeconds

        myStack = New System.Collections.ArrayList

    End Sub 'init
End Class
