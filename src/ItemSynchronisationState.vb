' Pairs an Exchange ItemId with the id the item got in the store, forming one entry of a folder's
' item index; ExchangeIdString carries the id through XML because ItemId itself is ignored by the
' serializer.
Imports System.Xml.Serialization
Imports Microsoft.Exchange.WebServices.Data

Public Class ItemSynchronisationState
    Private _ExchangeId As ItemId
    Private _CylaTiaId As String

    <XmlIgnoreAttribute()> _
    Public Property ExchangeId() As ItemId
        Get
            Return _ExchangeId
        End Get
        Set(ByVal value As ItemId)
            _ExchangeId = value
        End Set
    End Property

    Public Property ExchangeIdString() As String
        Get
            Return ExchangeId.ToString
        End Get
        Set(ByVal value As String)
            ExchangeId = New ItemId(value)
        End Set
    End Property

    Public Property CylaTiaId() As String
        Get
            Return _CylaTiaId
        End Get
        Set(ByVal value As String)
            _CylaTiaId = value
        End Set
    End Property

    Public Sub New(ByVal ExchangeId As ItemId, ByVal CylaTiaId As String)
        Me.ExchangeId = ExchangeId
        Me.CylaTiaId = CylaTiaId
    End Sub

    ''' <summary>
    ''' Required by XmlSerializer when index.xml is read.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
