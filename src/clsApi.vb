''' <summary>
''' Holds one record with an identifier, a data string and an on/off flag, filled through the
''' constructor or the public properties.
''' </summary>
Public Class clsApi
    Private _Id_Api As Long
    Public Property Id_Api() As Long
        Get
            Return _Id_Api
        End Get
        Set(ByVal Value As Long)
            _Id_Api = Value
        End Set
    End Property

    Private _Datos As String
    Public Property Datos() As String
        Get
            Return _Datos
        End Get
        Set(ByVal Value As String)
            _Datos = Value
        End Set
    End Property

    Private _Activar As Boolean
    Public Property Activar() As Boolean
        Get
            Return _Activar
        End Get
        Set(ByVal Value As Boolean)
            _Activar = Value
        End Set
    End Property

    Public Sub New(ByVal Nw_Id As Long, ByVal Nw_Datos As String, ByVal Nw_Activar As Long)
        Id_Api = Nw_Id
        Datos = Nw_Datos
        ' The Long argument converts implicitly to Boolean: zero gives False, and any other value,
        ' such as 1 or -1, gives True.
        Activar = Nw_Activar
    End Sub
End Class
