' Replaces the maker's client library ELROREX.SpedV.API, which is not to be had: the objects and
' enums that it hands to the program, as the server sends them in JSON.
Namespace Objects.Live
    ''' <summary>One named value of the convoy info, such as Velocity, Damage or DrivState.</summary>
    Public Class ConvoyInfoPart
        Public Property Name As String
        Public Property Value As Object
    End Class
End Namespace

Namespace Objects.Users
    Public Class User
        Public Property FormatName As String
    End Class

    Public Class PrivateMessage
        Public Property Text As String
    End Class
End Namespace

Namespace Objects.Speditions
    Public Class City
        Public Property Name As String
    End Class

    Public Class Freight
        Public Property Name As String
    End Class

    Public Class Task
        Public Property VisibleID As String
        Public Property Freightweight As Integer
        Public Property Freight As Freight
        Public Property StartCity As City
        Public Property DestCity As City
        Public Property User As Users.User
    End Class
End Namespace

Namespace Enums
    Public Enum ConvoyInfoDriveState
        Driving
        Approaching
        Arriving
        OMSI
        Failure
    End Enum

    Public Enum LoginKeyAnswer
        ValidKey
        InvalidKey
    End Enum
End Namespace

Namespace ServerCommunication.Answers
    Public Class ActTaskAnswer
        Public Property IsTaskActive As Boolean
        Public Property StartCity As Objects.Speditions.City
        Public Property DestCity As Objects.Speditions.City
        Public Property FreightWeight As Integer
        Public Property Freight As Objects.Speditions.Freight
    End Class
End Namespace

Namespace ServerCommunication.Helper
    Public Class Answer(Of T)
        Public Property Result As T
    End Class
End Namespace
