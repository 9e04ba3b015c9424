Public Class MELRADEXEnumerations
   '--- These are the values for PermissionGrantedFlags
   '     The rightmost 6 bits are merged into each files access rule but only for matching SID & AccessMask
   '     All perms are applied from "None" through "DenyStopJob" depending on AllowFullControl & DenyFullControl in creating an allow/deny rule
   '     After processing "None" through "DenyStopJob" apply "Full Control" after "Remove all inheritable Perms " has been called
   <Flags()> Public Enum PermissionGrantedFlags
      None = 0
      AllowFullControl = &H1
      AllowModify = &H2
      AllowExecute = &H4
      AllowRead = &H8
      AllowViewStatus = &H10              '--- Allow viewing status for the job (via GUI only)
      AllowStopJob = &H20                 '--- Allow the user to stop the selected running job from the GUI
      DenyFullControl = &H40              '--- Deny delete file/folder
      DenyModify = &H80                   '--- Deny modify file
      DenyExecute = &H100                 '--- Deny execute code
      DenyRead = &H200                    '--- Deny read the contents of a file
      DenyViewStatus = &H400              '--- Deny viewing status for the job (via GUI only)
      DenyStopJob = &H800                 '--- Deny the user to stop the selected running job from the GUI
      AllowAlterAlerts = &H1000           '--- Allow other user to change or delete an AlterAlert and not just the creating user
      DenyAlterAlerts = &H2000            '--- Deny other user to change or delete an AlterAlert and not just the creating user
      AllowRestores = &H4000              '--- Allow restores of any backupsets to all targets on the user's windows credential
      DenyRestores = &H8000               '--- Deny restores of any backupsets to all targets on the user's windows credential

      ''' <summary>
      ''' All Allow bits and no Deny bits: &amp;H3F Or &amp;H1000 Or &amp;H4000 = &amp;H503F. A
      ''' new Allow flag has to be added here to be part of full permissions.
      ''' </summary>
      FullPermissions = AllowFullControl Or AllowModify Or AllowExecute Or AllowRead Or AllowViewStatus Or AllowStopJob Or AllowAlterAlerts Or AllowRestores
   End Enum   ' PermissionGrantedFlags


End Class   ' MELRADEXEnumerations
