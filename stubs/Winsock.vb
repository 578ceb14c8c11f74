' Stand-in for the event-argument types of the Winsock library, which no package registry serves.
Public Class WinsockConnectionRequestEventArgs
    Inherits EventArgs
End Class

Public Class WinsockConnectedEventArgs
    Inherits EventArgs
End Class
