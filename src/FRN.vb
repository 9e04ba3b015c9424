Imports System.Runtime.Serialization

''' <summary>
''' 128-bit reference held as two Int64 halves. ToString prints FRN1 as the high half.
''' </summary>
<DataContract()>
Public Structure FRN
    Implements IComparable(Of FRN)

    <DataMember(Order:=1)>
    Public Property FRN1 As Int64

    <DataMember(Order:=2)>
    Public Property FRN2 As Int64

    Public Function CompareTo(other As FRN) As Integer Implements IComparable(Of FRN).CompareTo
        Dim Ret As Integer

        ' FRN1 decides the order. FRN2 is compared only when the FRN1 values are equal.
        Ret = FRN1.CompareTo(other.FRN1)
        If Ret = 0 Then
            Ret = FRN2.CompareTo(other.FRN2)
        End If
        Return Ret

    End Function

    Public Overrides Function ToString() As String

        ' For ReFS, FRN is a UInt128 formatted as hexadecimal, using the format:
        '                        000001BA BB97BA74 000E7A23 6728B681
        '                        0000     03C0490A9C00B609 0001E75A53DA4259
        ' Only FRN1 is printed, padded to 16 digits: FRN1 = 0x1A gives "FRN=0x000000000000001a".
        If FRN2 = 0 Then
            Return String.Format("FRN=0x{0:x16}", FRN1)
        Else
            ' FRN1 is unpadded and FRN2 is padded to 16 digits: FRN1 = 1, FRN2 = 0x2A gives
            ' "FRN=0x1000000000000002a".
            Return String.Format("FRN=0x{0:x}{1:x16}", FRN1, FRN2)
        End If
    End Function

End Structure
