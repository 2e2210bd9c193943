''' <summary>
''' Signals listeners: RaiseEvents fires XEvent then YEvent, and each assignment to Info stores the
''' text and fires XEvent.
''' </summary>
Public Class EventLogger
    Public Event XEvent()
    Public Event YEvent()
    Private _info As String
    Public Sub RaiseEvents()

        RaiseEvent XEvent()
        RaiseEvent YEvent()

    End Sub

    Public Property Info() As String
        Get
            Return _info
        End Get
        Set(ByVal NewValue As String)
            _info = NewValue
            RaiseEvent XEvent()
        End Set
    End Property

End Class
