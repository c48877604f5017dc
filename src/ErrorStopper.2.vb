''' <summary>
''' Counts events in a sliding time window. init sets the limit and the window, and creates the
''' list, so it must run before insert. Each insert stores the current time and returns whether the
''' limit is still unreached.
''' </summary>
Public Class ErrorStopper
    Dim nb_events As Integer = 0  ' Error number in nb_second
    Dim nb_seconds As Integer = 0 ' in seconds
    Dim myStack As ArrayList


    Public Sub New()

    End Sub

    Public Function insert() As Boolean
        Dim Value As Boolean = True
        Dim c As New DateTime
        Dim j As Integer
        Dim I As Date

        c = Now()
        myStack.Add(c)
        For j = myStack.Count To 1 Step -1
            I = myStack(0)
            If DateAdd(DateInterval.Second, nb_seconds, I) < Now Then
                myStack.RemoveAt(0)
            End If
        Next

        ' Example: with init(3, 60), the third insert within 60 seconds returns False.
        If myStack.Count >= nb_events Then
            Value = False
        End If

        insert = Value
    End Function

    Public Sub init(ByVal numberOfEvents As Integer, ByVal periodInSeconds As Integer)
        nb_events = numberOfEvents
        nb_seconds = periodInSeconds
        myStack = New ArrayList
    End Sub
End Class
