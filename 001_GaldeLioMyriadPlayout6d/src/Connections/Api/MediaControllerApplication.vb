' The Application the media controller reads its database through: its actions name it Application
' (the other controllers write My.Application), so this gives that name the daemon's own Application.
Namespace Connections.Api
    Partial Public Class MediaController

        Private ReadOnly Property Application As GaldeLio.MyriadPlayout6d.Application
            Get
                Return My.Application
            End Get
        End Property

    End Class
End Namespace
