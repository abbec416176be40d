' Stand-in for the licence dongle's library (dog_net_windows): the dongle is a device that this
' machine doesn't have, so no registration is ever found.
Namespace dog_net_windows._dog1
    Public Class RegClass
        ''' <summary>The registration kind on the dongle: "0", none found.</summary>
        Public Shared Function findRegisterKind() As String
            Return "0"
        End Function
    End Class
End Namespace
