Imports System.Runtime.Serialization
Imports MELRADEXStdEnumLib

''' <summary>
''' Configures which events to monitor.
''' </summary>
<DataContract()> _
Public Class MonitorRule

    ''' <summary>
    ''' DataContractSerializer does not run constructors or property initializers when it reads
    ''' an object, so nothing placed here applies to deserialized rules.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The event relation ID.
    ''' </summary>
    <DataMember(Order:=1)> _
    Public Property RuleNumber() As Integer
        Get
            Return _RuleNumber
        End Get
        Set(ByVal value As Integer)
            _RuleNumber = value
        End Set
    End Property
    Private _RuleNumber As Integer

    ''' <summary>
    ''' Monitor rule configuration flags.
    ''' </summary>
    <DataMember(Order:=2)> _
    Public Property Flags() As MonitorRule_Flags
        Get
            Return _Flags
        End Get
        Set(ByVal value As MonitorRule_Flags)
            _Flags = value
        End Set
    End Property
    Private _Flags As MonitorRule_Flags
    ''' <summary>
    ''' Alias for Flags And MonitorRule_Flags.ProcessSubfolders
    ''' </summary>
    Public ReadOnly Property ProcessSubfolders As Boolean
        Get
            ' Any set bit of the flag makes this True.
            Return (Me.Flags And MonitorRule_Flags.ProcessSubfolders) <> MonitorRule_Flags.None
        End Get
    End Property
    ''' <summary>
    ''' Alias for Flags And MonitorRule_Flags.ReturnPermissionChanges
    ''' </summary>
    Public ReadOnly Property ReturnPermissionChanges As Boolean
        Get
            Return (Me.Flags And MonitorRule_Flags.ReturnPermissionChanges) <> MonitorRule_Flags.None
        End Get
    End Property
    ''' <summary>
    ''' Alias for Flags And MonitorRule_Flags.Skip
    ''' </summary>
    Public ReadOnly Property Skip As Boolean
        Get
            ' This is written differently from the two tests above, but for a single-bit flag
            ' both forms give the same result.
            Return (Me.Flags And MonitorRule_Flags.Skip) = MonitorRule_Flags.Skip
        End Get
    End Property

    ''' <summary>
    ''' Only include objects with these attributes. 0 indicates no selection made.
    ''' </summary>
    ''' <remarks>Used in conjunction with ExcludeAttr</remarks>
    <DataMember(Order:=3)> _
    Public Property IncludeAttr() As WinAPIs.FileAttributes = Nothing

    ''' <summary>
    ''' This alias has no DataMember and applies a plain numeric cast, so all bits pass through
    ''' in both directions.
    ''' </summary>
    Public Property IncludeIOAttr() As System.IO.FileAttributes
        Get
            Return CType(Me.IncludeAttr, System.IO.FileAttributes)
        End Get
        Set(ByVal Value As System.IO.FileAttributes)
            Me.IncludeAttr = CType(Value, WinAPIs.FileAttributes)
        End Set
    End Property


    ''' <summary>
    ''' Exclude objects with these attributes. 0 indicates no selection made.
    ''' </summary>
    ''' <remarks>The exclude rule is applied after the include rule. A match to this exclude rule immediately 
    ''' filters this object out of future processing.</remarks>
    <DataMember(Order:=4)> _
    Public Property ExcludeAttr() As WinAPIs.FileAttributes = Nothing

    ''' <summary>
    ''' This alias has no DataMember and applies a plain numeric cast, so all bits pass through
    ''' in both directions.
    ''' </summary>
    Public Property ExcludeIOAttr() As System.IO.FileAttributes
        Get
            Return CType(Me.ExcludeAttr, System.IO.FileAttributes)
        End Get
        Set(ByVal Value As System.IO.FileAttributes)
            Me.ExcludeAttr = CType(Value, WinAPIs.FileAttributes)
        End Set
    End Property

    ''' <summary>
    ''' File Masks (null if none)
    ''' </summary>
    ''' <remarks>This property is used to store the file rule and the Exclude switch.</remarks>
    <DataMember(Order:=5)> _
    Public Property FileMasks() As TFileMask()

    ''' <summary>
    ''' Filter subfolder mask (null if none)
    ''' </summary>
    ''' <remarks>Only files where the path contains this subfolder mask are processed in the rule.</remarks>
    <DataMember(Order:=6)> _
    Public Property Subfolders() As TSubfolder()

    Public Overrides Function ToString() As String
        Dim s As String = String.Format("MonitorRule RuleNumber={0}, Flags={1}", RuleNumber, Flags.ToString) & Environment.NewLine & _
            String.Format("    IncludeIOAttr={0}, ExcludeIOAttr={1}", IncludeIOAttr.ToString, ExcludeIOAttr.ToString)
        Dim sb As New System.Text.StringBuilder(1024)
        With sb
            If Me.Subfolders IsNot Nothing Then
                For Each D As TSubfolder In Me.Subfolders
                    ' The separator depends on sb.Length, so it is skipped before the first
                    ' entry.
                    If .Length > 0 Then .Append(" | ")
                    ' A leading "-" marks an Exclude entry.
                    If D.Exclude Then .Append("-")
                    .Append(D.SubfolderMask)
                Next
            End If
            ' A Nothing or empty array prints "Subfolders=" with nothing after it.
            s &= Environment.NewLine & "    Subfolders=" & sb.ToString
            ' This clear must come before the file-mask loop. Without it, the first mask would
            ' get a " | " separator and the subfolder text would be repeated.
            sb.Clear()
            If Me.FileMasks IsNot Nothing Then
                For Each D As TFileMask In Me.FileMasks
                    If .Length > 0 Then .Append(" | ")
                    If D.Exclude Then .Append("-")
                    .Append(D.Mask)
                Next
            End If
            ' A Nothing or empty array prints "FileMasks=" with nothing after it.
            s &= Environment.NewLine & "    FileMasks=" & sb.ToString
        End With

        Return s
    End Function

    Public Function Clone() As MonitorRule
        ' MemberwiseClone copies RuleNumber, Flags and both attribute values. The two arrays
        ' are then rebuilt below so the copy shares neither array nor their elements.
        Dim Copy As MonitorRule = DirectCast(MemberwiseClone(), MonitorRule)

        With Copy
            If Me.FileMasks IsNot Nothing Then
                ' The new array has the same length as the source. An empty source array gives
                ' an empty copy.
                ReDim .FileMasks(UBound(Me.FileMasks))
                For i As Integer = 0 To UBound(Me.FileMasks)
                    .FileMasks(i) = Me.FileMasks(i).Clone()
                Next
            End If
            If Me.Subfolders IsNot Nothing Then
                ReDim .Subfolders(UBound(Me.Subfolders))
                For i As Integer = 0 To UBound(Me.Subfolders)
                    .Subfolders(i) = Me.Subfolders(i).Clone()
                Next
            End If
        End With

        Return Copy
    End Function

    <DataContract()> _
    Public Class TFileMask
        <DataMember(Order:=1)> _
        Public Property Mask As String
        <DataMember(Order:=2)> _
        Public Property Exclude As Boolean
        Public Function Clone() As TFileMask
            ' MemberwiseClone is a complete copy here, because the members are a String and a
            ' Boolean.
            Return DirectCast(MemberwiseClone(), TFileMask)
        End Function
    End Class
    <DataContract()> _
    Public Class TSubfolder
        <DataMember(Order:=1)> _
        Public Property SubfolderMask As String
        <DataMember(Order:=2)> _
        Public Property Exclude As Boolean
        Public Function Clone() As TSubfolder
            ' MemberwiseClone is a complete copy here, because the members are a String and a
            ' Boolean.
            Return DirectCast(MemberwiseClone(), TSubfolder)
        End Function
    End Class

    ''' <summary>
    ''' Monitor rule configuration flags.
    ''' </summary>
    <Flags()> _
    Public Enum MonitorRule_Flags
        None = 0
        ''' <summary>
        ''' Monitor subfolders.
        ''' </summary>
        ProcessSubfolders = 1
        ''' <summary>
        ''' Monitor permission changes.
        ''' </summary>
        ReturnPermissionChanges = 2
        ''' <summary>
        ''' Ignored.
        ''' </summary>
        ProcessOpenFiles = 4
        ''' <summary>
        ''' Skip this rule.
        ''' </summary>
        Skip = 8
    End Enum

End Class
