' Wraps the native InterRAS dial-up functions so that each call hands back an IErrorDesc instead
' of a raw status. The native layer reports failure as a negative number, which is negated, turned
' into a RAS error name by GetErrorDesc and raised as an exception that the same method catches
' and publishes into the returned error object. An instance owns one connection handle: Dial sets
' it, and HangUp or Dispose clears it. The shared methods read, create, list and delete phonebook
' entries, connections and devices without touching that handle. Text from native code arrives in
' fixed byte buffers that FromLPWSTR2String decodes as UTF-16 up to the first NUL.
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.CEWinAPI

Namespace Intersoft.RAS
''' <summary>
''' Every method catches exceptions raised inside its Try block and reports them through the
''' returned IErrorDesc, so callers must inspect that object rather than rely on exceptions. HangUp
''' only has a handle to release after a successful Dial.
''' </summary>
Public Class CRASCom
    Implements System.IDisposable

#Region "Lista de errores RAS"
    ''' <summary>
    ''' Maps a positive RAS error code to its symbolic name. Callers pass the negated native result,
    ''' so a native -676 is looked up as 676 and yields "ERROR_LINE_BUSY" together with its padding.
    ''' Any code outside 600 to 758 matches no Case, so the function ends without a Return and
    ''' yields Nothing.
    ''' </summary>
    Shared Function GetErrorDesc(ByVal dwError As Integer) As String
        Select Case dwError
            ' 600 opens the range and is reported as "PENDING", with no ERROR_ prefix and no
            ' padding, unlike every other entry.
            Case 600
                Return "PENDING"

            Case 601
                ' Most names are right-padded with spaces to a common width, so trim them before
                ' comparing or displaying them compactly.
                Return "ERROR_INVALID_PORT_HANDLE            "

            Case 602
                Return "ERROR_PORT_ALREADY_OPEN              "

            Case 603
                Return "ERROR_BUFFER_TOO_SMALL               "

            Case 604
                Return "ERROR_WRONG_INFO_SPECIFIED           "

            Case 605
                Return "ERROR_CANNOT_SET_PORT_INFO           "

            Case 606
                Return "ERROR_PORT_NOT_CONNECTED             "

            Case 607
                Return "ERROR_EVENT_INVALID                  "

            Case 608
                Return "ERROR_DEVICE_DOES_NOT_EXIST          "

            Case 609
                Return "ERROR_DEVICETYPE_DOES_NOT_EXIST      "

            Case 610
                Return "ERROR_BUFFER_INVALID                 "

            Case 611
                Return "ERROR_ROUTE_NOT_AVAILABLE            "

            Case 612
                Return "ERROR_ROUTE_NOT_ALLOCATED            "

            Case 613
                Return "ERROR_INVALID_COMPRESSION_SPECIFIED  "

            Case 614
                Return "ERROR_OUT_OF_BUFFERS                 "

            Case 615
                Return "ERROR_PORT_NOT_FOUND                 "

            Case 616
                Return "ERROR_ASYNC_REQUEST_PENDING          "

            Case 617
                Return "ERROR_ALREADY_DISCONNECTING          "

            Case 618
                Return "ERROR_PORT_NOT_OPEN                  "

            Case 619
                Return "ERROR_PORT_DISCONNECTED              "

            Case 620
                Return "ERROR_NO_ENDPOINTS                   "

            Case 621
                Return "ERROR_CANNOT_OPEN_PHONEBOOK          "

            Case 622
                Return "ERROR_CANNOT_LOAD_PHONEBOOK          "

            Case 623
                Return "ERROR_CANNOT_FIND_PHONEBOOK_ENTRY    "

            Case 624
                Return "ERROR_CANNOT_WRITE_PHONEBOOK         "

            Case 625
                Return "ERROR_CORRUPT_PHONEBOOK              "

            Case 626
                Return "ERROR_CANNOT_LOAD_STRING             "

            Case 627
                Return "ERROR_KEY_NOT_FOUND                  "

            Case 628
                Return "ERROR_DISCONNECTION                  "

            Case 629
                Return "ERROR_REMOTE_DISCONNECTION           "

            Case 630
                Return "ERROR_HARDWARE_FAILURE               "

            Case 631
                Return "ERROR_USER_DISCONNECTION             "

            Case 632
                Return "ERROR_INVALID_SIZE                   "

            Case 633
                Return "ERROR_PORT_NOT_AVAILABLE             "

            Case 634
                Return "ERROR_CANNOT_PROJECT_CLIENT          "

            Case 635
                Return "ERROR_UNKNOWN                        "

            Case 636
                Return "ERROR_WRONG_DEVICE_ATTACHED          "

            Case 637
                Return "ERROR_BAD_STRING                     "

            Case 638
                Return "ERROR_REQUEST_TIMEOUT                "

            Case 639
                Return "ERROR_CANNOT_GET_LANA                "

            Case 640
                Return "ERROR_NETBIOS_ERROR                  "

            Case 641
                Return "ERROR_SERVER_OUT_OF_RESOURCES        "

            Case 642
                Return "ERROR_NAME_EXISTS_ON_NET             "

            Case 643
                Return "ERROR_SERVER_GENERAL_NET_FAILURE     "

            Case 644
                Return "WARNING_MSG_ALIAS_NOT_ADDED          "

            Case 645
                Return "ERROR_AUTH_INTERNAL                  "

            Case 646
                Return "ERROR_RESTRICTED_LOGON_HOURS         "

            Case 647
                Return "ERROR_ACCT_DISABLED                  "

            Case 648
                Return "ERROR_PASSWD_EXPIRED                 "

            Case 649
                Return "ERROR_NO_DIALIN_PERMISSION           "

            Case 650
                Return "ERROR_SERVER_NOT_RESPONDING          "

            Case 651
                Return "ERROR_FROM_DEVICE                    "

            Case 652
                Return "ERROR_UNRECOGNIZED_RESPONSE          "

            Case 653
                Return "ERROR_MACRO_NOT_FOUND                "

            Case 654
                Return "ERROR_MACRO_NOT_DEFINED              "

            Case 655
                Return "ERROR_MESSAGE_MACRO_NOT_FOUND        "

            Case 656
                Return "ERROR_DEFAULTOFF_MACRO_NOT_FOUND     "

            Case 657
                Return "ERROR_FILE_COULD_NOT_BE_OPENED       "

            Case 658
                Return "ERROR_DEVICENAME_TOO_LONG            "

            Case 659
                Return "ERROR_DEVICENAME_NOT_FOUND           "

            Case 660
                Return "ERROR_NO_RESPONSES                   "

            Case 661
                Return "ERROR_NO_COMMAND_FOUND               "

            Case 662
                Return "ERROR_WRONG_KEY_SPECIFIED            "

            Case 663
                Return "ERROR_UNKNOWN_DEVICE_TYPE            "

            Case 664
                Return "ERROR_ALLOCATING_MEMORY              "

            Case 665
                Return "ERROR_PORT_NOT_CONFIGURED            "

            Case 666
                Return "ERROR_DEVICE_NOT_READY               "

            Case 667
                Return "ERROR_READING_INI_FILE               "

            Case 668
                Return "ERROR_NO_CONNECTION                  "

            Case 669
                Return "ERROR_BAD_USAGE_IN_INI_FILE          "

            Case 670
                Return "ERROR_READING_SECTIONNAME            "

            Case 671
                Return "ERROR_READING_DEVICETYPE             "

            Case 672
                Return "ERROR_READING_DEVICENAME             "

            Case 673
                Return "ERROR_READING_USAGE                  "

            Case 674
                Return "ERROR_READING_MAXCONNECTBPS          "

            Case 675
                Return "ERROR_READING_MAXCARRIERBPS          "

            Case 676
                Return "ERROR_LINE_BUSY                      "

            Case 677
                Return "ERROR_VOICE_ANSWER                   "

            Case 678
                Return "ERROR_NO_ANSWER                      "

            Case 679
                Return "ERROR_NO_CARRIER                     "

            Case 680
                Return "ERROR_NO_DIALTONE                    "

            Case 681
                Return "ERROR_IN_COMMAND                     "

            Case 682
                Return "ERROR_WRITING_SECTIONNAME            "

            Case 683
                Return "ERROR_WRITING_DEVICETYPE             "

            Case 684
                Return "ERROR_WRITING_DEVICENAME             "

            Case 685
                Return "ERROR_WRITING_MAXCONNECTBPS          "

            Case 686
                Return "ERROR_WRITING_MAXCARRIERBPS          "

            Case 687
                Return "ERROR_WRITING_USAGE                  "

            Case 688
                Return "ERROR_WRITING_DEFAULTOFF             "

            Case 689
                Return "ERROR_READING_DEFAULTOFF             "

            Case 690
                Return "ERROR_EMPTY_INI_FILE                 "

            Case 691
                Return "ERROR_AUTHENTICATION_FAILURE         "

            Case 692
                Return "ERROR_PORT_OR_DEVICE                 "

            Case 693
                Return "ERROR_NOT_BINARY_MACRO               "

            Case 694
                Return "ERROR_DCB_NOT_FOUND                  "

            Case 695
                Return "ERROR_STATE_MACHINES_NOT_STARTED     "

            Case 696
                Return "ERROR_STATE_MACHINES_ALREADY_STARTED "

            Case 697
                Return "ERROR_PARTIAL_RESPONSE_LOOPING       "

            Case 698
                Return "ERROR_UNKNOWN_RESPONSE_KEY           "

            Case 699
                Return "ERROR_RECV_BUF_FULL                  "

            Case 700
                Return "ERROR_CMD_TOO_LONG                   "

            Case 701
                Return "ERROR_UNSUPPORTED_BPS                "

            Case 702
                Return "ERROR_UNEXPECTED_RESPONSE            "

            Case 703
                Return "ERROR_INTERACTIVE_MODE               "

            Case 704
                Return "ERROR_BAD_CALLBACK_NUMBER            "

            Case 705
                Return "ERROR_INVALID_AUTH_STATE             "

            Case 706
                Return "ERROR_WRITING_INITBPS                "

            Case 707
                Return "ERROR_X25_DIAGNOSTIC                 "

            Case 708
                Return "ERROR_ACCT_EXPIRED                   "

            Case 709
                Return "ERROR_CHANGING_PASSWORD              "

            Case 710
                Return "ERROR_OVERRUN                        "

            Case 711
                ' This entry and 751 to 756 mix tab characters into their padding, so their width
                ' differs from the space-padded names when printed.
                Return "ERROR_RASMAN_CANNOT_INITIALIZE	     "

            Case 712
                Return "ERROR_BIPLEX_PORT_NOT_AVAILABLE      "

            Case 713
                Return "ERROR_NO_ACTIVE_ISDN_LINES           "

            Case 714
                Return "ERROR_NO_ISDN_CHANNELS_AVAILABLE     "

            Case 715
                Return "ERROR_TOO_MANY_LINE_ERRORS           "

            Case 716
                Return "ERROR_IP_CONFIGURATION               "

            Case 717
                Return "ERROR_NO_IP_ADDRESSES                "

            Case 718
                Return "ERROR_PPP_TIMEOUT                    "

            Case 719
                Return "ERROR_PPP_REMOTE_TERMINATED          "

            Case 720
                Return "ERROR_PPP_NO_PROTOCOLS_CONFIGURED    "

            Case 721
                Return "ERROR_PPP_NO_RESPONSE                "

            Case 722
                Return "ERROR_PPP_INVALID_PACKET             "

            Case 723
                Return "ERROR_PHONE_NUMBER_TOO_LONG          "

            Case 724
                Return "ERROR_IPXCP_NO_DIALOUT_CONFIGURED    "

            Case 725
                Return "ERROR_IPXCP_NO_DIALIN_CONFIGURED     "

            Case 726
                Return "ERROR_IPXCP_DIALOUT_ALREADY_ACTIVE   "

            Case 727
                Return "ERROR_ACCESSING_TCPCFGDLL            "

            Case 728
                Return "ERROR_NO_IP_RAS_ADAPTER              "

            Case 729
                Return "ERROR_SLIP_REQUIRES_IP               "

            Case 730
                Return "ERROR_PROJECTION_NOT_COMPLETE        "

            Case 731
                Return "ERROR_PROTOCOL_NOT_CONFIGURED        "

            Case 732
                Return "ERROR_PPP_NOT_CONVERGING             "

            Case 733
                Return "ERROR_PPP_CP_REJECTED                "

            Case 734
                Return "ERROR_PPP_LCP_TERMINATED             "

            Case 735
                Return "ERROR_PPP_REQUIRED_ADDRESS_REJECTED  "

            Case 736
                Return "ERROR_PPP_NCP_TERMINATED             "

            Case 737
                Return "ERROR_PPP_LOOPBACK_DETECTED          "

            Case 738
                Return "ERROR_PPP_NO_ADDRESS_ASSIGNED        "

            Case 739
                Return "ERROR_CANNOT_USE_LOGON_CREDENTIALS   "

            Case 740
                Return "ERROR_TAPI_CONFIGURATION             "

            Case 741
                Return "ERROR_NO_LOCAL_ENCRYPTION            "

            Case 742
                Return "ERROR_NO_REMOTE_ENCRYPTION           "

            Case 743
                Return "ERROR_REMOTE_REQUIRES_ENCRYPTION     "

            Case 744
                Return "ERROR_IPXCP_NET_NUMBER_CONFLICT      "

            Case 745
                Return "ERROR_INVALID_SMM                    "

            Case 746
                Return "ERROR_SMM_UNINITIALIZED              "

            Case 747
                Return "ERROR_NO_MAC_FOR_PORT                "

            Case 748
                Return "ERROR_SMM_TIMEOUT                    "

            Case 749
                Return "ERROR_BAD_PHONE_NUMBER               "

            Case 750
                Return "ERROR_WRONG_MODULE                   "

            Case 751
                Return "ERROR_PPP_MAC						 "

            Case 752
                Return "ERROR_PPP_LCP						 "

            Case 753
                Return "ERROR_PPP_AUTH						 "

            Case 754
                Return "ERROR_PPP_NCP						 "

            Case 755
                Return "ERROR_POWER_OFF						 "

            Case 756
                Return "ERROR_POWER_OFF_CD					 "

            Case 757
                Return "ERROR_DIAL_ALREADY_IN_PROGRESS       "

            Case 758
                Return "ERROR_RASAUTO_CANNOT_INITIALIZE      "
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Handle of the connection opened by Dial, where 0 means none is held. Dial will not dial
    ''' again while it is nonzero. HangUp resets it to 0 only when the native hang-up does not
    ''' report a negative result.
    ''' </summary>
    Protected m_hConn As Integer = 0

    ''' <summary>
    ''' Dials the named phonebook entry through InterRAS and keeps the returned handle. If a handle
    ''' is already held, it returns an empty error object at once without dialing, so a second Dial
    ''' is a no-op rather than a second connection.
    ''' </summary>
    Public Function Dial(ByVal strEntry As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRASConn:Dial"

        Try
            If Not m_hConn = 0 Then Return objError
            Dim hConn As Integer = IntersoftAPI.InterRAS.Dial(strEntry)
            ' Any result not above zero counts as failure, including 0, which is also the
            ' no-connection value of m_hConn. For example, a result of -678 becomes
            ' GetErrorDesc(678), "ERROR_NO_ANSWER", as the exception message.
            If hConn <= 0 Then
                Throw New Exception(GetErrorDesc(-1 * hConn))
            Else
                ' Only a positive handle is stored, which keeps the rule that a nonzero m_hConn
                ' means a live connection.
                m_hConn = hConn
            End If

        Catch ex As Exception
            ' Publish records the exception under the module tag. On this path m_hConn is left as
            ' it was before the call.
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function

    ''' <summary>
    ''' Hangs up the held handle and clears it so Dial may run again. The native hang-up is called
    ''' even when m_hConn is 0. Only a negative result is treated as failure, and in that case the
    ''' handle is kept so a later HangUp can retry it.
    ''' </summary>
    Public Function HangUp() As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRASConn:Dial"

        Try
            Dim resultado As Integer = IntersoftAPI.InterRAS.HangUp(m_hConn)
            If resultado < 0 Then
                Throw New Exception(GetErrorDesc(-1 * resultado))
            Else
                m_hConn = 0
            End If
        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function

    ''' <summary>
    ''' Hangs up on disposal. The IErrorDesc from HangUp is discarded, so a failed hang-up during
    ''' Dispose is not reported to the caller.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.HangUp()
    End Sub

    ''' <summary>
    ''' Reads the phonebook entry named by strLogin into the ByRef outputs. The native call fills
    ''' fixed byte buffers with UTF-16 text, which are decoded afterwards. dwCountryCode is passed
    ''' straight through and filled directly by the native call.
    ''' </summary>
    Public Shared Function GetRasData(ByVal strLogin As String, ByRef strUserName As String, ByRef strPassword As String, ByRef strDomain As String, ByRef dwCountryCode As Integer, ByRef strPhoneNumber As String, ByRef strAreaCode As String, ByRef strDeviceName As String, ByRef strReserved As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRasCom:GetRasData"

        Try
            ' In VB an upper bound of 1024 gives 1025 bytes per buffer. Only the first 1024 are
            ' decoded, so each field holds at most 512 UTF-16 characters.
            Dim baUsername(1024), baPassword(1024), baDomain(1024) As Byte
            Dim baPhoneNumber(1024), baAreaCode(1024), baDeviceName(1024) As Byte
            Dim baReserved(1024) As Byte

            Dim intResp As Integer
            intResp = IntersoftAPI.InterRAS.GetRasEntry(strLogin, baUsername, baPassword, baDomain, dwCountryCode, baPhoneNumber, baAreaCode, baDeviceName, baReserved)
            ' Throwing here skips the conversions below, so on failure the string outputs keep the
            ' values the caller passed in.
            If intResp < 0 Then
                Throw New Exception(GetErrorDesc(-1 * intResp))
            End If
            ' Each field is cut at its first NUL character, so bytes the native side left after
            ' the terminator are ignored.
            strUserName = FromLPWSTR2String(baUsername, 1024)
            strPassword = FromLPWSTR2String(baPassword, 1024)
            strDomain = FromLPWSTR2String(baDomain, 1024)
            strPhoneNumber = FromLPWSTR2String(baPhoneNumber, 1024)
            strAreaCode = FromLPWSTR2String(baAreaCode, 1024)
            strDeviceName = FromLPWSTR2String(baDeviceName, 1024)

        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function

    ''' <summary>
    ''' Creates a phonebook entry from the given values by passing the strings straight to the
    ''' native layer. Although the parameters are ByRef, none is reassigned here. A negative native
    ''' result becomes the matching GetErrorDesc name in the returned error.
    ''' </summary>
    Public Shared Function CreateRasEntry(ByVal strLogin As String, ByRef strUserName As String, ByRef strPassword As String, ByRef strDomain As String, ByRef dwCountryCode As Integer, ByRef strPhoneNumber As String, ByRef strAreaCode As String, ByRef strDeviceName As String, ByRef strReserved As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRasCom:CreateRasEntry"

        Try
            Dim intResp As Integer
            intResp = IntersoftAPI.InterRAS.CreateRasEntry(strLogin, strUserName, strPassword, strDomain, dwCountryCode, strPhoneNumber, strAreaCode, strDeviceName, strReserved)
            If intResp < 0 Then
                Throw New Exception(GetErrorDesc(-1 * intResp))
            End If
        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function


    ''' <summary>
    ''' Returns the active connection names as an array, built from the '/'-separated string
    ''' produced by the string overload of GetConnections. Empty segments and segments that start
    ''' with a backtick are dropped.
    ''' </summary>
    Public Shared Function GetConnections(ByRef strConexiones() As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRASConn:GetConnections"

        Try
            Dim strTemp As String = ""
            ' Clearing the incoming array first means that any failure before the ReDim leaves the
            ' caller holding Nothing rather than a stale list.
            If strConexiones IsNot Nothing Then
                strConexiones = Nothing
            End If

            ' Replaces the local error object with the one from the string overload, so that
            ' overload's failure is returned unchanged.
            objError = GetConnections(strTemp)
            If objError.IsError() Then Return objError

            Dim vnombres() As String = strTemp.Split("/"c)
            Dim num_items As Integer = 0
            ' The first pass only counts the names that will be kept, so the array can be sized
            ' before it is filled.
            For Each item As String In vnombres
                If (item.Length > 0) AndAlso (Not item.Substring(0, 1) = "`") Then num_items += 1
            Next

            ' ReDim with upper bound num_items makes num_items + 1 slots, and the last one stays
            ' Nothing. For example, "a/`b//c" splits into "a", "`b", "" and "c", counts 2, and
            ' yields {"a", "c", Nothing}.
            ReDim strConexiones(num_items)
            num_items = 0
            For Each item As String In vnombres
                ' Uses the same filter as the counting pass. The two tests must stay identical, or
                ' the index would run past the array or leave gaps in it.
                If (item.Length > 0) AndAlso (Not item.Substring(0, 1) = "`") Then
                    strConexiones(num_items) = item
                    num_items += 1
                End If
            Next

        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function


    ''' <summary>
    ''' Returns the raw '/'-separated connection list, truncated at the first NUL as the other
    ''' enumerators.
    ''' </summary>
    Public Shared Function GetConnections(ByRef strConexiones As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRASConn:GetConnections"

        Try
            ' The buffer is 1025 bytes but only 1024 are decoded, the same limit as the other
            ' enumerators.
            Dim baConexiones(1024) As Byte
            ' The native return value is ignored, so only an exception from the call or from
            ' decoding is reported as an error.
            Call IntersoftAPI.InterRAS.EnumConnections(baConexiones)
            strConexiones = FromLPWSTR2String(baConexiones, 1024)
        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try

        Return objError
    End Function

    ''' <summary>
    ''' Lists phonebook entry names as one raw string. It follows the GetConnections pattern: a
    ''' buffer filled by the native enumerator, decoded up to the first NUL, with the native return
    ''' value left unchecked.
    ''' </summary>
    Public Shared Function GetConnectionsEntries(ByRef strConexiones As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRASConn:GetConnectionsEntries"

        Try
            Dim baEntries(1024) As Byte
            Call IntersoftAPI.InterRAS.EnumEntries(baEntries)
            strConexiones = FromLPWSTR2String(baEntries, 1024)
        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function

    ''' <summary>
    ''' Lists RAS devices as one raw string. The separator between device names is whatever the
    ''' native EnumDev writes, and nothing here parses it.
    ''' </summary>
    Public Shared Function GetDevices(ByRef strDevices As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRASConn:GetDevices"

        Try
            Dim baDevices(1024) As Byte
            Call IntersoftAPI.InterRAS.EnumDev(baDevices)
            strDevices = FromLPWSTR2String(baDevices, 1024)
        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function

    ''' <summary>
    ''' Deletes the named phonebook entry. strEntry is ByRef but only read. A negative result is
    ''' reported through GetErrorDesc, and any other value counts as success.
    ''' </summary>
    Public Shared Function DeleteEntry(ByRef strEntry As String) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strModule As String = "CRASConn:DeleteEntry"

        Try
            Dim resultado As Integer = IntersoftAPI.InterRAS.DeleteEntry(strEntry)
            If resultado < 0 Then
                Throw New Exception(GetErrorDesc(-1 * resultado))
            End If
        Catch ex As Exception
            objError.Publish(ex, strModule)
        End Try
        Return objError
    End Function

    ''' <summary>
    ''' Decodes a UTF-16LE byte buffer written by native code into a string, stopping at the first
    ''' NUL. Tamano is a byte count, so 1024 covers 512 characters. It must not exceed the array
    ''' length, or GetString throws.
    ''' </summary>
    Private Shared Function FromLPWSTR2String(ByVal cadena() As Byte, ByVal Tamano As Integer) As String
        Dim temp As String = ""
        Dim caracter As String
        ' The whole span is decoded before it is scanned, so characters after the terminator are
        ' decoded but then discarded.
        Dim texto As String = System.Text.Encoding.Unicode.GetString(cadena, 0, Tamano)
        Dim i As Integer
        For i = 0 To texto.Length - 1
            caracter = texto.Substring(i, 1)
            ' Asc of the NUL character is 0, which marks the end of the native string. If there is
            ' no NUL, the loop finishes and the whole decoded span is returned.
            If Asc(caracter) = 0 Then
                Return temp
            Else
                temp = temp & texto.Substring(i, 1)
            End If
        Next
        Return temp
    End Function

End Class
End Namespace
