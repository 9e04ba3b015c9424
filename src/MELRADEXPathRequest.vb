' Carries one path request as a data contract, and the DataMember Order values fix the serialized
' field sequence. Clone gives a copy that does not share FilePathInfo with the source. ToString
' renders every field for tracing.
Option Explicit On
#If DEBUG Then
Option Strict On
#Else
Option Strict Off
#End If

Imports System.Runtime.Serialization

<DataContract()>
Public Class MELRADEXPathRequest

    <DataMember(Order:=1)>
    Public Property ErrorCode As Integer    ' Win32 error code

    <DataMember(Order:=2)>
    Public Property NetType As Integer

    <DataMember(Order:=3)>
    Public Property ServerName As String    ' Server name from UNC path

    <DataMember(Order:=4)>
    Public Property Flags As MELRADEX_PathParts_Flags

    <DataMember(Order:=5)>
    Public Property RootPathLength As Integer

    <DataMember(Order:=6)>
    Public Property FilePath As String

    <DataMember(Order:=7)>
    Public Property FilePathInfo As MELRADEXPathInfo

    Public Function Clone() As MELRADEXPathRequest
        ' MemberwiseClone copies each property value, so FilePathInfo would still point at the
        ' source's object; it is replaced below by the result of its own Clone when it is present.
        Clone = CType(MyBase.MemberwiseClone, MELRADEXPathRequest)
        With Clone
            If Me.FilePathInfo IsNot Nothing Then .FilePathInfo = Me.FilePathInfo.Clone
        End With

    End Function

    Public Overrides Function ToString() As String
        ' Flags goes on a second, indented line. With Flags = SetServer Or MakeUNC (value 5), the
        ' Flags-attributed enum prints both names separated by a comma.
        Dim sbError As String = String.Format("MELRADEXPathRequest: ErrorCode={0}, NetType={1}, ServerName={2}, RootPathLength={3}, FilePath={4}{5}    Flags={6}",
                                              ErrorCode, NetType.ToString, ServerName, RootPathLength, FilePath, Environment.NewLine, Flags.ToString)

        ' A third line is added only when FilePathInfo is set.
        If FilePathInfo IsNot Nothing Then
            sbError &= Environment.NewLine
            sbError &= "    FilePathInfo=" & FilePathInfo.ToString
        End If

        ToString = sbError
    End Function

    ''' <summary>
    ''' The values are distinct bits, so they can be combined; None (0) means no option is set.
    ''' </summary>
    <Flags()>
    Public Enum MELRADEX_PathParts_Flags
        None = 0
        MELRADEX_PathParts_Flag_SetServer = &H1
        MELRADEX_PathParts_Flag_Expand = &H2
        MELRADEX_PathParts_Flag_MakeUNC = &H4
    End Enum

End Class
