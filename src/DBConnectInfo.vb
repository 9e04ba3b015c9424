Option Strict On
Option Explicit On 

Imports System.Runtime.Serialization
Imports ZendaTec.MELRADEXEnumerations
Imports System.Text

''' <summary>
''' This class contains the information required by a client to 
''' connect to the server databases.
''' </summary>
<DataContract()> Public Class DBConnectInfo

    ''' <summary>
    ''' This is the ID of the database file, i.e the value found in the
    ''' SysInfoTable record of the SirisSys.mdb
    ''' </summary>
    <DataMember(Order:=1)> Public Property DBGuid() As System.Guid

    ''' <summary>
    ''' This is the path to a Jet database. If this property has a value 
    ''' then this value should be used when you connect to the specified database
    ''' </summary>
    <DataMember(Order:=2)> Public Property JetPath() As String

    <DataMember(Order:=3)> Public Property SQLServerName() As String

    <DataMember(Order:=4)> Public Property SQLDBName() As String

    <DataMember(Order:=5)> Public Property PermissionsGroups() As String()

    <DataMember(Order:=6)> Public Property PermissionsGranted() As PermissionGrantedFlags()

    ''' <summary>
    ''' This is a General Purpose String 
    ''' </summary>
    <DataMember(Order:=7)> Public Property Register1() As String

    ''' <summary>
    ''' This is another General Purpose String 
    ''' </summary>
    <DataMember(Order:=8)> Public Property Register2() As String

    <DataMember(Order:=9)> Public Property SQLFailServer() As String

    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder(1024)
        With sb
            .Append("DBConnectInfo ")
            .AppendFormat("DBGuid={0}, JetPath={1}", DBGuid.ToString, JetPath)
            ' Reading ClassSize here computes it and caches it on first use.
            .AppendFormat(", ClassSize={0:n0}", ClassSize)
            If SharedHelper.TraceSerializedSizes = True Then
                .AppendFormat(", SerializedSize={0:n0}", SharedHelper.SerializedSize(Me))
            End If
            .Append(Environment.NewLine)
            .AppendFormat("    SQLServerName={0}, SQLDBName={1}, SQLFailServer={2}", SQLServerName, SQLDBName, SQLFailServer)
            ' Len treats Nothing as zero. Only the presence of Register1 is shown, never its text.
            If Len(Register1) > 0 Then
                .Append(", SQL account used")
            End If
            If PermissionsGroups IsNot Nothing Then
                ' With no Granted array, or one of a different length, only group names are
                ' printed, so no Granted index can run past its end.
                If PermissionsGranted Is Nothing OrElse PermissionsGranted.Length <> PermissionsGroups.Length Then
                    ' An empty Groups array has UBound -1, so the loop runs zero times.
                    For n As Integer = 0 To UBound(PermissionsGroups)
                        .Append(Environment.NewLine)
                        .AppendFormat("    Permissions Group={0}", PermissionsGroups(n))
                    Next
                Else
                    For n As Integer = 0 To UBound(PermissionsGroups)
                        .Append(Environment.NewLine)
                        .AppendFormat("    Permissions Group={0}, Granted={1}", PermissionsGroups(n), PermissionsGranted(n))
                    Next
                End If
            End If
        End With
        Return sb.ToString
    End Function

    Public Function Clone() As DBConnectInfo
        ' MemberwiseClone shares both permission arrays with the original. They are rebuilt below
        ' when Groups is present.
        Dim dbg As DBConnectInfo = CType(Me.MemberwiseClone(), DBConnectInfo)

        If Me.PermissionsGroups IsNot Nothing Then
            ReDim dbg.PermissionsGroups(UBound(Me.PermissionsGroups))
            ' Granted is sized to match Groups even when the source has none. Its entries then
            ' stay at the enum's zero value.
            ReDim dbg.PermissionsGranted(UBound(Me.PermissionsGroups))
            Array.Copy(Me.PermissionsGroups, dbg.PermissionsGroups, Me.PermissionsGroups.Length)
            If Me.PermissionsGranted IsNot Nothing Then
                For n As Integer = 0 To Math.Min(Me.PermissionsGranted.Length, dbg.PermissionsGranted.Length) - 1
                    dbg.PermissionsGranted(n) = Me.PermissionsGranted(n)
                Next
            End If
        End If
        Return dbg
    End Function

    ''' <summary>
    ''' Returns the number of bytes used to store this class
    ''' </summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            ' Zero marks a size that has not been computed. A computed result is at least 92 (64 +
            ' 16 + 12), so it never looks uncomputed. Property changes after the first read are
            ' not reflected.
            If _ClassSize = 0 Then
                _ClassSize = 0
                _ClassSize += 64 ' Pointers for this class

                _ClassSize += 16 ' 4 Ints
                ' For this class, I know that all the strings are SHORT strings (i.e. less than 255 characters so each length takes one byte
                Dim utf8 As New System.Text.UTF8Encoding
                ' The & operator turns Nothing into an empty string. If JetPath is "C:\a.mdb" and
                ' every other string is empty, this adds 12 + 8, giving 100 with the lines above.
                _ClassSize += (12 + utf8.GetByteCount(Me.JetPath & Me.SQLServerName & Me.SQLDBName & Me.Register1 & Me.Register2 & Me.SQLFailServer & ""))
                ' Each permissions Group has a pointer and a one byte length
                If PermissionsGroups IsNot Nothing Then
                    _ClassSize += (8 * PermissionsGroups.Length)
                    For i As Integer = 0 To UBound(PermissionsGroups)
                        ' Each group costs 8 + 2 + its UTF-8 byte count, so "Admins" adds 16.
                        _ClassSize += (2 + utf8.GetByteCount(PermissionsGroups(i) & ""))
                    Next
                End If

                If PermissionsGranted IsNot Nothing Then
                    _ClassSize += (4 * PermissionsGranted.Length)
                End If
            End If
            Return _ClassSize
        End Get
    End Property
    '=======================================================
    Private _ClassSize As Integer

End Class
