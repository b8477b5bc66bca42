' Code-behind for a web page that drives a hardware key through native functions declared here.
' Each of its three button handlers runs the same sequence: call RY2_Find, then RY2_Open, then one
' operation (generate a new uid, write a block, or read a block), then RY2_Close. Every step's
' status is appended to List1. The page fields hold the return code, handle, uid and buffers only
' while one handler runs, and nothing is carried from one handler to the next. A non-negative
' RY2_Open result is the handle used by every later call, so an open must come before any
' operation.
Imports System.Web.UI

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A zero return means no key was found, and a negative one is an error code. The handlers log
    ''' the value and leave early on either.
    ''' </summary>
    Public Declare Function RY2_Find Lib "ROCKEY2.DLL" () As Integer
    ''' <summary>
    ''' A non-negative result is the device handle, and a negative one is an error code. hid is an
    ''' out parameter filled by the library. The uid-generation handler passes AUTO_MODE with uid 0,
    ''' and the read and write handlers pass mode 1 with the typed uid.
    ''' </summary>
    Public Declare Function RY2_Open Lib "ROCKEY2.DLL" (ByVal mode As Integer, ByVal uid As Integer, ByRef hid As Integer) As Integer
    ''' <summary>
    ''' Every path that got a handle from RY2_Open calls this before leaving, whether or not the
    ''' operation succeeded.
    ''' </summary>
    Public Declare Sub RY2_Close Lib "ROCKEY2.DLL" (ByVal hndl As Integer)
    ''' <summary>
    ''' The new uid comes back through the ByRef uid, derived from seed. isProtect takes one of the
    ''' ROCKEY2_*_WRITE_PROTECT flags.
    ''' </summary>
    Public Declare Function RY2_GenUID Lib "ROCKEY2.DLL" (ByVal hndl As Integer, ByRef uid As Integer, ByVal seed As String, ByVal isProtect As Integer) As Integer
    ''' <summary>
    ''' The library writes the block into the passed string, so the caller must size it first. The
    ''' read handler fills it with 512 null characters.
    ''' </summary>
    Public Declare Function RY2_Read Lib "ROCKEY2.DLL" (ByVal hndl As Integer, ByVal block_index As Short, ByVal buffer512 As String) As Integer
    Public Declare Function RY2_Write Lib "ROCKEY2.DLL" (ByVal hndl As Integer, ByVal block_index As Short, ByVal buffer512 As String) As Integer


    'mode
    Public Const AUTO_MODE As Short = &H0         'auto mode,force change to hid mode when uid can't find rockey2.
    ''' <summary>
    ''' &amp;HFFFFS is a Short literal equal to -1, and it widens to -1 when passed as the Integer
    ''' mode.
    ''' </summary>
    Public Const HID_MODE As Short = &HFFFFS      'force use hid mode,prevent use another rockey2.

    'RY2_GenUID flag
    Public Const ROCKEY2_DISABLE_WRITE_PROTECT As Short = &H0   'read/write can by diasbled
    ''' <summary>
    ''' The uid-generation handler passes the DISABLE flag, so the protection can later be turned
    ''' off.
    ''' </summary>
    Public Const ROCKEY2_ENSABLE_WRITE_PROTECT As Short = &H1   'read/write can by protected,can n't be disabled


    'Error code
    Public Const RY2ERR_SUCCESS As Short = &H0                                                  '&H00000000  Execute success
    ''' <summary>
    ''' These codes have the top bit set, so as Integer they are negative. For example,
    ''' &amp;HA0100001 is below zero, which is why each handler treats retcode &lt; 0 as failure.
    ''' </summary>
    Public Const RY2ERR_NO_SUCH_DEVICE As Integer = &HA0100001                             '&HA0100001 No such device
    Public Const RY2ERR_NOT_OPENED_DEVICE As Integer = &HA0100002                          '&HA0100002 Device doesn't opened
    Public Const RY2ERR_WRONG_UID As Integer = &HA0100003                                  '&HA0100003 Wrong UID
    Public Const RY2ERR_WRONG_INDEX As Integer = &HA0100004                                '&HA0100004 Wrong index,must 0-4
    Public Const RY2ERR_TOO_LONG_SEED As Integer = &HA0100005                              '&HA0100005 Too long seed
    Public Const RY2ERR_WRITE_PROTECT As Integer = &HA0100006                              '&HA0100006 Have been write protected
    Public Const RY2ERR_OPEN_DEVICE As Integer = &HA0100007                                '&HA0100007 Open device error
    Public Const RY2ERR_READ_REPORT As Integer = &HA0100008                                '&HA0100008 Read report error
    Public Const RY2ERR_WRITE_REPORT As Integer = &HA0100009                               '&HA0100009 Write report error
    '-------------------------------------------
    Public Const RY2ERR_SETUP_DI_GET_DEVICE_INTERFACE_DETAIL As Integer = &HA010000A       '&HA010000A SetupDiGetDeviceInterfaceDetail error
    Public Const RY2ERR_GET_ATTRIBUTES As Integer = &HA010000B                             '&HA010000B Get attributes error
    Public Const RY2ERR_GET_PREPARSED_DATA As Integer = &HA010000C                         '&HA010000C Get preparsed data error
    Public Const RY2ERR_GETCAPS As Integer = &HA010000D                                    '&HA010000D Getcaps error
    Public Const RY2ERR_FREE_PREPARSED_DATA As Integer = &HA010000E                        '&HA010000E Free preparsed data error
    Public Const RY2ERR_FLUSH_QUEUE As Integer = &HA010000F                                '&HA010000F Flush queue error
    Public Const RY2ERR_SETUP_DI_CLASS_DEVS As Integer = &HA0100010                        '&HA0100010 SetupDiClassDevs error
    Public Const RY2ERR_GET_SERIAL As Integer = &HA0100011                                 '&HA0100011 Get serial string error
    Public Const RY2ERR_GET_PRODUCT_STRING As Integer = &HA0100012                         '&HA0100012 Get product string error
    Public Const RY2ERR_TOO_LONG_DEVICE_DETAIL As Integer = &HA0100013                     '&HA0100013 Too long device detail
    '-------------------------------------------
    Public Const RY2ERR_UNKNOWN_DEVICE As Integer = &HA0100020                             '&HA0100020 Unknown device
    Public Const RY2ERR_VERIFY As Integer = &HA0100021                                     '&HA0100021 verify error
    Public Const RY2ERR_UNKNOWN_ERROR As Integer = &HA010FFFF                              '&HA010FFFF Unknow error



    ''' <summary>
    ''' Overwritten at each step: first with RY2_Find's result, then with RY2_Open's handle or
    ''' error, then with the operation's status.
    ''' </summary>
    Private retcode
    ''' <summary>
    ''' Copied from RY2_Open's non-negative return and passed to the operation and to RY2_Close.
    ''' </summary>
    Private hndl
    Private block_index As Short
    ''' <summary>
    ''' uid holds either the value RY2_GenUID produced or the number parsed from the prompt. hid
    ''' only receives RY2_Open's output.
    ''' </summary>
    Private uid, hid As Integer
    Private buff As String
    Private seed As String
    Private stri As String
    Private curline As Short

    ''' <summary>
    ''' Creates a new uid on the first key found. The key must then be re-plugged before the read
    ''' and write handlers can open it with that uid.
    ''' </summary>
    Protected Sub btnGenUID_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGenUID.Click
        retcode = RY2_Find()
        If retcode < 0 Then
            List1.Items.Add("No Find rockey2 " & Hex(retcode))
            Exit Sub
        End If
        If retcode = 0 Then
            List1.Items.Add("No Find rockey2 " & Hex(retcode))
            Exit Sub
        End If
        List1.Items.Add("Find rockey2 :" & Hex(retcode))
        '---------------------------------------------------------------
        retcode = RY2_Open(AUTO_MODE, 0, hid)
        If retcode < 0 Then
            List1.Items.Add("No Open rockey2 :" & Hex(retcode))
        Else
            List1.Items.Add("Open Rockey2:" & Hex(retcode))
            ' The non-negative open result doubles as the handle for the calls that follow.
            hndl = retcode

            seed = InputBox("Input,Please input seed :(eg: 12345)")
            ' The uid is written into the uid field only when retcode is non-negative, so the
            ' success branch logs the fresh value.
            retcode = RY2_GenUID(hndl, uid, seed, ROCKEY2_DISABLE_WRITE_PROTECT)
            If retcode < 0 Then
                List1.Items.Add("GenUID Error " & Hex(retcode))
                RY2_Close(hndl)
            Else
                List1.Items.Add("GunUID OK :" & uid)
                RY2_Close(hndl)
                ' The handle is already closed here, so the new uid is not used within this
                ' request.
                List1.Items.Add("You must plug out Rockey2 and re-plug to enable new uid.")
            End If
        End If
    End Sub

    Protected Sub btnWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnWrite.Click
        retcode = RY2_Find()
        If retcode < 0 Then
            List1.Items.Add("No Find rockey2 " & Hex(retcode))
            Exit Sub
        End If
        If retcode = 0 Then
            List1.Items.Add("No find rockey2: " & Hex(retcode))
            Exit Sub
        End If
        List1.Items.Add("Find rockey2 :" & Hex(retcode))
        '---------------------------------------------------------------
        stri = InputBox("Input','please input uid : (eg: 715400947)")
        ' Val parses leading digits and returns 0 for text with none. For example, "715400947"
        ' gives 715400947, "12ab" gives 12, and "abc" gives 0.
        uid = Val(stri)
        ' The literal mode 1 matches neither named mode constant. The open succeeds or fails
        ' depending on the uid just typed.
        retcode = RY2_Open(1, uid, hid)
        If retcode < 0 Then
            List1.Items.Add("Error: " & Hex(retcode))
        Else
            ' uid and the hex handle are joined with no separator. For example, uid 715400947 with
            ' handle 1 shows as "7154009471".
            List1.Items.Add("Open rockey2  UID:" & uid & Hex(retcode))
            hndl = retcode

            stri = InputBox("Input,Please input write block index(0-4)")
            ' Val's Double result is narrowed to Short. "3" becomes block 3, and non-numeric input
            ' becomes block 0.
            block_index = Val(stri)
            stri = InputBox("Input,Please input write data :(eg:helloworld)")
            ' The typed text is sent as the block's data exactly as entered.
            retcode = RY2_Write(hndl, block_index, stri)
            If retcode < 0 Then
                List1.Items.Add("Error: " & Hex(retcode))
                RY2_Close(hndl)
            Else
                List1.Items.Add("Write:  " & stri)
                RY2_Close(hndl)
            End If
        End If
    End Sub

    Protected Sub btnRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRead.Click
        retcode = RY2_Find()
        If retcode < 0 Then
            List1.Items.Add("No Find rockey2 " & Hex(retcode))
            Exit Sub
        End If
        If retcode = 0 Then
            List1.Items.Add("No find rockey2: " & Hex(retcode))
            Exit Sub
        End If
        List1.Items.Add("Find rockey2 :" & Hex(retcode))
        '---------------------------------------------------------------
        stri = InputBox("Input','please input uid : (eg:715400947)")
        uid = Val(stri)
        retcode = RY2_Open(1, uid, hid)
        If retcode < 0 Then
            List1.Items.Add("Error: " & Hex(retcode))
        Else
            List1.Items.Add("Open rockey2  UID:" & uid & Hex(retcode))
            hndl = retcode

            stri = InputBox("Input,Please input Read  block index(0-4)")
            block_index = Val(stri)
            ' Pre-sizes the buffer so RY2_Read has 512 characters to fill in place.
            buff = New String(vbNullChar, 512)
            retcode = RY2_Read(hndl, block_index, buff)
            If retcode < 0 Then
                List1.Items.Add("Error: " & Hex(retcode))
                RY2_Close(hndl)
            Else
                ' Shows buff as RY2_Read left it, including any null characters the read did not
                ' overwrite.
                List1.Items.Add("Read:  " & buff)
                RY2_Close(hndl)
            End If
        End If
    End Sub
End Class
