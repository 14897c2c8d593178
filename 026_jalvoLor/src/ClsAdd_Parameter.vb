''' <summary>
''' Holds a parameter name, Guid and the AsFamily and AsType flags.
''' </summary>
Public Class ClsAdd_Parameter
    Public Property Name As String


    Public Property Guid As String


    Public Property AsFamily As Boolean


    Public Property AsType As Boolean

End Class
