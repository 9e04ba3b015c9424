' Measures a message's protobuf-net size by serializing it into a throwaway memory stream and
' returning the stream length; the bytes themselves are discarded.
Imports System.IO
Imports System.ServiceModel
Imports ProtoBuf

Imports MELRADEXStdEnumLib.MELRADEXEnums
Imports MELRADEXStdBaseLib

Public Class SharedHelper

   Public Shared Function SerializedSize(Of T)(ByVal MsgItem As T) As Long
      Dim size As Long = 0
      Using ms As New MemoryStream
         Serializer.Serialize(Of T)(ms, MsgItem)
         size = ms.Length
      End Using
      Return size
   End Function   ' SerializedSize<T>

   Public Shared TraceSerializedSizes As Boolean = False

End Class   ' SharedHelper
