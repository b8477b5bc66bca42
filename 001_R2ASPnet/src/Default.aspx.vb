' Drives a hardware key through native library calls from three button handlers on a web page,
' writing each step's outcome into the response as text with hex-formatted return codes. Every
' handler follows the same order: RY2_Find, then RY2_Open whose non-negative result becomes the
' handle, then one operation (RY2_GenUID, RY2_Write or RY2_Read), then RY2_Close on both the
' success and error branches of that operation. The handlers share the page fields retcode, hndl,
' uid, stri and buff, but each handler assigns them before reading them, so no value carries
' between handlers. Seeds, uids, block indexes and data come from InputBox prompts.
Partial Public Class _Default
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' The handlers treat a negative result as an error code, zero as no key present, and a
    ''' positive result as permission to go on to RY2_Open.
    ''' </summary>
    Public Declare Function RY2_Find Lib "ROCKEY2.DLL" Alias "RY2_Find" () As Integer

    ''' <summary>
    ''' A non-negative result is the handle that later calls take as hndl. btnGenUID_Click passes
    ''' AUTO_MODE with uid 0, while the read and write handlers pass mode 1 with a typed uid.
    ''' </summary>
    Public Declare Function RY2_Open Lib "ROCKEY2.DLL" Alias "RY2_Open" _
    (ByVal mode As Integer, ByVal uid As Integer, ByRef hid As Integer) As Integer

    Public Declare Sub RY2_Close Lib "ROCKEY2.DLL" Alias "RY2_Close" (ByVal hndl As Integer)

    ''' <summary>
    ''' uid is ByRef, so the generated value lands in the caller's uid field. isProtect takes one of
    ''' the ROCKEY2_*_WRITE_PROTECT constants.
    ''' </summary>
    Public Declare Function RY2_GenUID Lib "ROCKEY2.DLL" Alias "RY2_GenUID" _
    (ByVal hndl As Integer, ByRef uid As Integer, ByVal seed As String, ByVal isProtect As Integer) As Integer

    ''' <summary>
    ''' The caller sizes buffer512 before the call: btnRead_Click fills it with 512 Chr(0)
    ''' characters.
    ''' </summary>
    Public Declare Function RY2_Read Lib "ROCKEY2.DLL" Alias "RY2_Read" _
    (ByVal hndl As Integer, ByVal block_index As Short, ByVal buffer512 As String) As Integer

    ''' <summary>
    ''' Uses the same block_index numbering as RY2_Read. Both handlers prompt for 0-4.
    ''' </summary>
    Public Declare Function RY2_Write Lib "ROCKEY2.DLL" Alias "RY2_Write" _
    (ByVal hndl As Integer, ByVal block_index As Short, ByVal buffer512 As String) As Integer

    ''' <summary>
    ''' These are values for RY2_Open's mode argument. Only AUTO_MODE is referenced; the read and
    ''' write handlers pass the literal 1.
    ''' </summary>
    Public Const AUTO_MODE As Short = &H0S           '//automatic find mode
    Public Const HID_MODE As Short = &HFFFFS           '//specific hid mode
    ''' <summary>
    ''' These are flags for RY2_GenUID's isProtect argument. btnGenUID_Click passes the disable
    ''' value 0.
    ''' </summary>
    Public Const ROCKEY2_DISABLE_WRITE_PROTECT As Short = 0
    Public Const ROCKEY2_ENSABLE_WRITE_PROTECT As Short = 1
    Public Const RY2ERR_SUCCESS As Short = &H0S      '//successfully return
    ''' <summary>
    ''' These hex Integer literals have the top bit set, so every RY2ERR_ value is negative. That is
    ''' why each handler tests retcode &lt; 0 and prints codes through Hex.
    ''' </summary>
    Public Const RY2ERR_NO_SUCH_DEVICE As Integer = &HA0100001  '//no such device
    Public Const RY2ERR_NOT_OPENED_DEVICE As Integer = &HA0100002  '//device not opened
    Public Const RY2ERR_WRONG_UID As Integer = &HA0100003     '//invalid uid
    Public Const RY2ERR_WRONG_INDEX As Integer = &HA0100004   '//invalid index
    Public Const RY2ERR_TOO_LONG_SEED As Integer = &HA0100005   '//invalid seed
    Public Const RY2ERR_WRITE_PROTECT As Integer = &HA0100006  '//data block is write protected
    Public Const RY2ERR_OPEN_DEVICE As Integer = &HA0100007   '//can't open a device
    Public Const RY2ERR_READ_REPORT As Integer = &HA0100008   '//can't read report
    Public Const RY2ERR_WRITE_REPORT As Integer = &HA0100009  '//can't write report
    Public Const RY2ERR_SETUP_DI_GET_DEVICE_INTERFACE_DETAIL As Integer = &HA010000A  '//SetupDiGetDeviceInterfaceDetail() of setupapi.h return error
    Public Const RY2ERR_GET_ATTRIBUTES As Integer = &HA010000B  '//HidD_GetAttributes() of hid.dll return error
    Public Const RY2ERR_GET_PREPARSED_DATA As Integer = &HA010000C  '//HidD_GetPreparsedData() of hid.dll return error
    Public Const RY2ERR_GETCAPS As Integer = &HA010000D    '//HidP_GetCaps() of hid.dll return error
    Public Const RY2ERR_FREE_PREPARSED_DATA As Integer = &HA010000E    '//HidD_FreePreparsedData() of hid.dll return error
    Public Const RY2ERR_FLUSH_QUEUE As Integer = &HA010000F  '//HidD_FlushQueue() of hid.dll return error
    Public Const RY2ERR_SETUP_DI_CLASS_DEVS As Integer = &HA0100010  '//SetupDiClassDevs() of setupapi.h return error
    Public Const RY2ERR_GET_SERIAL As Integer = &HA0100011   '//HidD_GetSerialNumberString() of hid.dll return error
    Public Const RY2ERR_GET_PRODUCT_STRING As Integer = &HA0100012   '// HidD_GetProductString() of hid.dll return error
    Public Const RY2ERR_TOO_LONG_DEVICE_DETAIL As Integer = &HA0100013   '//The required device detailed data is too long
    Public Const RY2ERR_UNKNOWN_DEVICE As Integer = &HA0100020  '//It isn't a real rockey2
    Public Const RY2ERR_VERIFY As Integer = &HA0100021     '//The data that is read back is unequal to the data that is written.
    Public Const RY2ERR_UNKNOWN_ERROR As Integer = &HA010FFFF '//unknown error


    ''' <summary>
    ''' retcode and hndl are typed Object, so retcode &lt; 0 and passing hndl to Integer parameters
    ''' depend on late-bound conversion.
    ''' </summary>
    Dim retcode As Object
    Dim hndl As Object
    Dim block_index As Short
    Dim uid As Integer
    Dim hid As Integer
    Dim buff As String
    Dim seed As String
    Dim stri As String
    Dim curline As Short


    ''' <summary>
    ''' Generates a new uid from a typed seed on the first key found. It prints the uid and tells
    ''' the user to re-plug the key before the new uid is used.
    ''' </summary>
    Protected Sub btnGenUID_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGenUID.Click
        retcode = RY2_Find()
                ' A negative Find result ends the handler at once. Zero is reported and then falls
                ' through to End Sub without opening anything.
                If retcode < 0 Then
                    Response.Write("No Find rockey2 " & Hex(retcode) & "<br />")
                    Exit Sub
                End If
                If retcode = 0 Then
                    Response.Write("No Find rockey2 " & Hex(retcode) & "<br />")
                Else
                    Response.Write("Find rockey2 :" & Hex(retcode) & "<br />")
                    ' uid 0 is passed because no user ID is known before one is generated.
                    retcode = RY2_Open(AUTO_MODE, 0, hid)
                    If retcode < 0 Then
                        Response.Write("No Open rockey2 :" & Hex(retcode) & "<br />")
                    Else
                        Response.Write("Open Rockey2:" & Hex(retcode) & "<br />")
                        ' Keeps the handle until RY2_Close. Every call on this key in between
                        ' needs it.
                        hndl = retcode
                        seed = InputBox("Input,Please input seed :(eg: 12345)", , "")
                        ' On success the new uid is written into the uid field, and the next
                        ' branch prints it.
                        retcode = RY2_GenUID(hndl, uid, seed, ROCKEY2_DISABLE_WRITE_PROTECT)
                        If retcode < 0 Then
                            Response.Write("GenUID Error " & Hex(retcode) & "<br />")
                            ' Closes on the error path too, so a failed generation does not leave
                            ' the handle open.
                            RY2_Close(hndl)
                        Else
                            Response.Write("GunUID OK :" & uid)
                            RY2_Close(hndl)
                            Response.Write("You must plug out Rockey2 and re-plug to enable new uid.")
                        End If
                    End If
                End If
    End Sub

    ''' <summary>
    ''' Writes typed text into one data block of a key opened by a typed uid.
    ''' </summary>
    Protected Sub btnWrite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        retcode = RY2_Find()
                If retcode < 0 Then
                    Response.Write("No Find rockey2 " & Hex(retcode) & "<br />")
                    Exit Sub
                End If
                If retcode = 0 Then
                    Response.Write("No find rockey2: " & Hex(retcode) & "<br />")
                Else
                    Response.Write("Find rockey2 :" & Hex(retcode) & "<br />")
                    stri = InputBox("Input','please input uid : (eg: 715400947)", , "")
                    ' Val reads leading digits: "715400947" gives 715400947, and text with no
                    ' digits gives 0.
                    uid = Val(stri)
                    retcode = RY2_Open(1, uid, hid)
                    ' If the open fails, no handle is held, so this branch prints the code without
                    ' calling RY2_Close.
                    If retcode < 0 Then
                        Response.Write("Error: " & Hex(retcode) & "<br />")
                    Else
                        Response.Write("Open rockey2  UID:" & uid & Hex(retcode) & "<br />")
                        hndl = retcode
                        stri = InputBox("Input,Please input write block index(0-4)", , "")
                        ' Val("3") gives 3, stored as Short. Values outside 0-4 are passed to
                        ' RY2_Write unchanged, and any error it returns comes back negative.
                        block_index = Val(stri)
                        stri = InputBox("Input,Please input write data :(eg:helloworld)", , "")
                        ' The typed text is passed as the block buffer exactly as entered.
                        retcode = RY2_Write(hndl, block_index, stri)
                        If retcode < 0 Then
                            Response.Write("Error: " & Hex(retcode) & "<br />")
                            RY2_Close(hndl)
                        Else
                            Response.Write("Write:  " & stri)
                            ' Both branches close the handle, so each click opens and releases the
                            ' key exactly once.
                            RY2_Close(hndl)
                        End If
                    End If
                End If
    End Sub

    ''' <summary>
    ''' Reads one data block from a key opened by a typed uid and prints its contents.
    ''' </summary>
    Protected Sub btnRead_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRead.Click
        retcode = RY2_Find()
                If retcode < 0 Then
                    Response.Write("No Find rockey2 " & Hex(retcode) & "<br />")
                    Exit Sub
                End If
                If retcode = 0 Then
                    Response.Write("No find rockey2: " & Hex(retcode) & "<br />")
                Else
                    Response.Write("Find rockey2 :" & Hex(retcode) & "<br />")
                    stri = InputBox("Input','please input uid : (eg:715400947)", , "")
                    uid = Val(stri)
                    retcode = RY2_Open(1, uid, hid)
                    If retcode < 0 Then
                        Response.Write("Error: " & Hex(retcode) & "<br />")
                    Else
                        Response.Write("Open rockey2  UID:" & uid & Hex(retcode) & "<br />")
                        hndl = retcode
                        stri = InputBox("Input,Please input Read  block index(0-4)", , "")
                        block_index = Val(stri)
                        ' Gives the library a 512-character buffer to fill. Unused positions stay
                        ' Chr(0).
                        buff = New String(Chr(0), 512)
                        retcode = RY2_Read(hndl, block_index, buff)
                        If retcode < 0 Then
                            Response.Write("Error: " & Hex(retcode) & "<br />")
                            RY2_Close(hndl)
                        Else
                            ' Prints the whole buffer, including any trailing Chr(0) characters.
                            Response.Write("Read:  " & buff)
                            RY2_Close(hndl)
                        End If
                    End If
                End If
    End Sub
End Class
