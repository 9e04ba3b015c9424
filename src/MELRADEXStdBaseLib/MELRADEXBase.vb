Namespace Global.MELRADEXStdBaseLib
    ''' <summary>
    ''' Shared dates, file-time limits, formatting helpers and ids used by the message classes.
    ''' </summary>
    Public Class MELRADEXBase

        ''' <summary>
        ''' The database's zero date; an unset date holds this value.
        ''' </summary>
        Public Shared ReadOnly DBDateZero As Date = #1/1/1900#

        ''' <summary>
        ''' The latest date that databases and time-zone shifts handle without overflow.
        ''' </summary>
        Public Shared ReadOnly DBDateSafeMax As Date = #12/31/9998#

        ''' <summary>
        ''' FILETIME range kept one day inside 1601-01-01 .. 9999-12-31 UTC, so that
        ''' DateTime.FromFileTime and a shift by any time zone succeed for each value in it.
        ''' </summary>
        Public Const MinFileTime As Long = 864000000000L
        Public Const MaxFileTime As Long = 2650466879999999999L

        Public Enum MELRADEXProgramIds
            None = 0
            MELRADEXAdmin = 1
            MELRADEXMaster = 2
            MELRADEXClientLauncher = 3
        End Enum

        Public Enum ProductIds
            None = 0
        End Enum

        Public Enum EventCategory
            None = 0
            FileIO = 1
            Network = 2
            Security = 3
            Journal = 4
        End Enum

        Public Enum EventSeverity
            None = 0
            Information = 1
            Warning = 2
            [Error] = 3
        End Enum

        ''' <summary>
        ''' Joins the two 32-bit halves of a Win32 size; the low half is taken unsigned.
        ''' </summary>
        Public Shared Function MELRADEX_IntegersToLong(ByVal High As Integer, ByVal Low As Integer) As Long
            Return (CLng(High) << 32) Or (CLng(Low) And &HFFFFFFFFL)
        End Function

        ''' <summary>
        ''' Formats a byte count in KB, MB, GB or TB with two decimals, e.g. 1536 gives "1.50 KB".
        ''' ShowBytes adds the exact count, DecimalUnits steps by 1000 instead of 1024, and
        ''' WholeNumbers drops the decimals.
        ''' </summary>
        Public Shared Function FormatByteCount(ByVal ByteCount As Long, ByVal ShowBytes As Boolean,
                                               ByVal DecimalUnits As Boolean, ByVal WholeNumbers As Boolean) As String
            Dim Units() As String = {"bytes", "KB", "MB", "GB", "TB"}
            Dim UnitSize As Double = If(DecimalUnits, 1000.0, 1024.0)
            Dim Value As Double = ByteCount
            Dim Unit As Integer = 0
            While Math.Abs(Value) >= UnitSize AndAlso Unit < Units.Length - 1
                Value /= UnitSize
                Unit += 1
            End While
            Dim Result As String = If(Unit = 0, String.Format("{0:n0} bytes", ByteCount),
                                      String.Format(If(WholeNumbers, "{0:n0} {1}", "{0:n2} {1}"), Value, Units(Unit)))
            If ShowBytes AndAlso Unit > 0 Then Result &= String.Format(" ({0:n0} bytes)", ByteCount)
            Return Result
        End Function

        ''' <summary>
        ''' Items joined with ", ", led by their count when ShowCount is set: "2: a, b".
        ''' </summary>
        Public Shared Function DisplayArray(Of T)(ByVal Items As IEnumerable(Of T), ByVal ShowCount As Boolean) As String
            Dim Text As String = String.Join(", ", Items)
            If ShowCount Then Text = String.Format("{0:n0}: {1}", Items.Count, Text)
            Return Text
        End Function

        ''' <summary>
        ''' Entries as key=value joined with ", ", led by their count when ShowCount is set.
        ''' </summary>
        Public Shared Function DisplayDictionary(Of TKey, TValue)(ByVal Items As IDictionary(Of TKey, TValue), ByVal ShowCount As Boolean) As String
            Return DisplayArray(Items.Select(Function(Entry) String.Format("{0}={1}", Entry.Key, Entry.Value)), ShowCount)
        End Function

        ''' <summary>
        ''' Two upper-case hex digits per byte, with no separator: {10, 255} gives "0AFF".
        ''' </summary>
        Public Shared Function DisplayHexFromBytes(ByVal Bytes As Byte()) As String
            Return BitConverter.ToString(Bytes).Replace("-", "")
        End Function

    End Class
End Namespace
