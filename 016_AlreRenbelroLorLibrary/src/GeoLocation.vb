' Holds a latitude, a longitude and an integer accuracy as a data contract. The DataContract and
' DataMember attributes let DataContractSerializer exchange all three values.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

<DataContract()>
Public Class GeoLocation

    Private _dblLatitude As Double
    Private _dblLongitude As Double
    Private _intAccuracy As Integer

    ''' <summary>
    ''' The parameterless constructor leaves all three values at zero.
    ''' </summary>
    Public Sub New()
    End Sub

    <DataMember()>
    Public Property Latitude() As Double
        Get
            Return _dblLatitude
        End Get
        Set(ByVal value As Double)
            _dblLatitude = value
        End Set
    End Property

    <DataMember()>
    Public Property Longitude() As Double
        Get
            Return _dblLongitude
        End Get
        Set(ByVal value As Double)
            _dblLongitude = value
        End Set
    End Property

    <DataMember()>
    Public Property Accuracy() As Integer
        Get
            Return _intAccuracy
        End Get
        Set(ByVal value As Integer)
            _intAccuracy = value
        End Set
    End Property

End Class
