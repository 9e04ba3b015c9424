' Wraps one object, serialized with protobuf-net, as a byte array inside a data contract.
' ObjectType and Method tag the payload so a receiver knows what it holds.
' SerializeObjectWithProtoBuf fills SerializedData and ClassSize. Deserialize must later be called
' with the same type T to rebuild the object. ClassSize is only a rough figure used for display.
Option Explicit On
#If DEBUG Then
Option Strict On
#Else
Option Strict Off
#End If

Imports System.Runtime.Serialization
Imports System.IO
Imports ProtoBuf
Imports System.Text

<DataContract()>
Public Class MELRADEXSerialized

#Region "Properties"

    ''' <summary>
    ''' The only method and the only object type both start at 1. An unset field therefore holds 0,
    ''' and ToString shows it as the number 0 rather than a name.
    ''' </summary>
    Public Enum Methods
        CallbackStatusPackages = 1
    End Enum

    Public Enum ObjectTypes
        StatusPackages = 1
    End Enum

    ''' <summary>
    ''' None is the only flag defined, so Flags is always 0 unless a caller casts in other values.
    ''' </summary>
    <Flags()>
    Public Enum MELRADEXSerialized_Flags
        None = 0
    End Enum

#End Region

#Region "Class Data"

    Private _ObjectType As ObjectTypes
    Private _Method As Methods
    Private _Flags As MELRADEXSerialized_Flags
    Private _ClassSize As Integer
    Private _SerializedData As Byte()

#End Region

#Region "Class Properties"

    ''' <summary>
    ''' The DataMember Order values set the field sequence for the contract serializer.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property ObjectType As ObjectTypes
        Get
            ObjectType = _ObjectType
        End Get
        Set(value As ObjectTypes)
            _ObjectType = value
        End Set
    End Property

    <DataMember(Order:=2)>
    Public Property Method As Methods
        Get
            Method = _Method
        End Get
        Set(value As Methods)
            _Method = value
        End Set
    End Property

    <DataMember(Order:=3)>
    Public Property Flags As MELRADEXSerialized_Flags
        Get
            Flags = _Flags
        End Get
        Set(value As MELRADEXSerialized_Flags)
            _Flags = value
        End Set
    End Property

    <DataMember(Order:=4)>
    Public Property ClassSize As Integer
        Get
            ClassSize = _ClassSize
        End Get
        Set(value As Integer)
            _ClassSize = value
        End Set
    End Property

    <DataMember(Order:=5)>
    Public Property SerializedData As Byte()
        Get
            SerializedData = _SerializedData
        End Get
        Set(value As Byte())
            _SerializedData = value
        End Set
    End Property

#End Region

#Region "Class Methods"

    Public Sub SerializeObjectWithProtoBuf(Of T)(ByVal SourceObject As T)

        Using ms As New MemoryStream

            ' The protobuf encoding of SourceObject is written into the stream. ToArray copies the
            ' whole buffer whatever Position is.
            Serializer.Serialize(Of T)(ms, SourceObject)
            ms.Flush()
            SerializedData = ms.ToArray()

        End Using


        ' Make an initial estimate for the size of this class instance - for display purposes only.
        ClassSize = 20
        ' The size is a fixed 20 plus the payload length, so a 100-byte payload gives ClassSize
        ' 120.
        If (SerializedData Is Nothing) = False Then
            ClassSize += SerializedData.Length
        End If

    End Sub

    Public Function Deserialize(Of T)() As T

        Using ms As New MemoryStream
            If (SerializedData Is Nothing) = False Then
                ms.Write(SerializedData, 0, SerializedData.Length)
                ms.Flush()
            End If
            ' Write leaves Position at the end of the data. Without this reset the deserializer
            ' would start reading at the end and see no bytes.
            ms.Position = 0

            ' The protobuf wire format carries no type name, so T must match the type that was
            ' serialized.
            Deserialize = Serializer.Deserialize(Of T)(ms)

        End Using

    End Function

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder(2048)
        With sb
            .AppendFormat("MELRADEXSerialized ObjectType={0}", ObjectType)
            .AppendFormat(", Method={0}", Method)
            .AppendFormat(", Flags={0}", Flags)
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            ' Only the payload length is reported, never its bytes.
            If SerializedData Is Nothing Then
                .Append(", SerializedData=(Nothing)")
            Else
                .AppendFormat(", SerializedData.Length={0:n0}", SerializedData.Length)
            End If
        End With
        ToString = sb.ToString
    End Function

#End Region

End Class
