' The platform API's JSON replies and bodies; the property names are those of the JSON.

Public Class CancelBody
    Public Property cancelReasonId As String
    Public Property cancelNote As String
End Class

Public Class CancelOption
    Public Property id As String
    Public Property message As String
End Class

Public Class Restorant
    Public Property id As String
    Public Property name As String
    ''' <summary>100 open, 200 closed.</summary>
    Public Property status As Integer
End Class

Public Class LoginResponse
    Public Property restaurantId As String
    Public Property token As String
End Class
