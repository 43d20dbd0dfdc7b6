' Wraps the native multidll library for talking to data terminals over a serial port. Shared
' DllImport declarations expose its calls, and enums name its return codes, baud-rate indexes,
' upload save modes, modem replies and control bytes. SendCommand does not use the framed HM_
' calls. It builds a frame by hand (STX, command text, two checksum bytes, terminal address byte),
' writes it one byte at a time through HC_putch, and collects the reply through HC_getch on the
' port in COMPORT. BufferToString and BufferToVerbose render these byte buffers for display, and
' Interprete turns a framed reply into a return code. The description helpers map codes and
' command names to readable text.
Imports System.Runtime.InteropServices

''' <summary>
''' The native declarations are Shared and bind to the one loaded library. The port settings and
''' helper functions are instance members, so each MultiDLL object carries its own COMPORT and
''' TERMINAL_ADDRESS for SendCommand.
''' </summary>
Public Class MultiDLL
 'This class provides MultiDLL functions and necessary enums etc
 'Remark:
 'Make sure, that MULTIDLL.DLL is found in OS path
 '  or call SetDLLDirectory(&o208) after DLLImport and before HM_-call
 'to set current directory for loading DLLs
 Public Const BUFFER_SIZE As Integer = 100
 'For Multi DLL
 '
 <DllImport("multidll", EntryPoint:="HM_time_delay")> _
 Public Shared Sub HM_time_delay(ByVal time_period As Integer)
 End Sub
 '
 <DllImport("multidll", EntryPoint:="HM_set_time_out")> _
 Public Shared Sub HM_set_time_out(ByVal delay_time As Integer)
 End Sub
 '
 <DllImport("multidll", EntryPoint:="HM_get_power_saving_status")> _
 Public Shared Function HM_get_power_saving_status() As Boolean
 End Function
 ''' <summary>
 ''' Pairs with HM_get_power_saving_status. DllImport marshals the Boolean as a 4-byte Win32 BOOL by
 ''' default.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_set_power_saving_status")> _
 Public Shared Sub HM_set_power_saving_status(ByVal status As Boolean)
 End Sub
 '
 <DllImport("multidll", EntryPoint:="HM_get_ESC_delay")> _
 Public Shared Function HM_get_ESC_delay() As Integer
 End Function
 ''' <summary>
 ''' Setter for the value HM_get_ESC_delay reads back. GetInfo describes this delay in milliseconds,
 ''' applied after each ESC command.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_set_ESC_delay")> _
 Public Shared Sub HM_set_ESC_delay(ByVal delay_time As Integer)
 End Sub
 '
 <DllImport("multidll", EntryPoint:="HM_get_NAK_delay")> _
 Public Shared Function HM_get_NAK_delay() As Integer
 End Function
 ''' <summary>
 ''' Setter for the delay read by HM_get_NAK_delay, which GetInfo describes as the wait after a NAK
 ''' before a retry.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_set_NAK_delay")> _
 Public Shared Sub HM_set_NAK_delay(ByVal delay_time As Integer)
 End Sub
 '
 <DllImport("multidll", EntryPoint:="HM_SetRetryTimes")> _
 Public Shared Sub HM_SetRetryTimes(ByVal iCount As Integer)
 End Sub
 ''' <summary>
 ''' Reads the count set by HM_SetRetryTimes. GetInfo ties it to resuming a download or upload after
 ''' a time-out.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_GetRetryTimes")> _
 Public Shared Function HM_GetRetryTimes() As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_version")> _
 Public Shared Function HM_version() As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_get_return_string_length")> _
 Public Shared Function HM_get_return_string_length(ByVal index As Integer) As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_OpenCommPort")> _
 Public Shared Function HM_OpenCommPort(ByVal port As Integer, _
       ByVal nComBaud As BAUDRATE_ENUM, _
       ByVal nComDatabit As Integer, _
       ByVal nComParity As Integer, _
       ByVal nComStopBit As Integer) As Boolean
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_get_time_out")> _
 Public Shared Function HM_get_time_out() As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_CloseCommPort")> _
 Public Shared Sub HM_CloseCommPort(ByVal port As Integer)
 End Sub
 '
 <DllImport("multidll", EntryPoint:="HM_get_upload_file_save_mode")> _
 Public Shared Function HM_get_upload_file_save_mode() As COMMUNICATIONMODE_ENUM
 End Function
 ''' <summary>
 ''' The mode is a COMMUNICATIONMODE_ENUM value: 0 creates a new file, 1 overwrites the target and 2
 ''' appends to it.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_set_upload_file_save_mode")> _
 Public Shared Sub HM_set_upload_file_save_mode(ByVal mode As COMMUNICATIONMODE_ENUM)
 End Sub
 '
 <DllImport("multidll", EntryPoint:="HM_download1_continue")> _
 Public Shared Function HM_download1_continue() As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_upload1_continue")> _
 Public Shared Function HM_upload1_continue() As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HC_modem_cmd_mode")> _
 Public Shared Function HC_modem_cmd_mode(ByVal port As Integer, _
       ByVal wait As Integer) As COMMUNICATION_RETURNCODE
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_get_power_saving_return")> _
 Public Shared Function HM_get_power_saving_return() As COMMUNICATION_RETURNCODE
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_autoboot_rom")> _
 Public Shared Function HM_autoboot_rom(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal fn As String) As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_alarm")> _
 Public Shared Function HM_alarm(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal iSoundCode As Integer) As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_show_message")> _
 Public Shared Function HM_show_message(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal iID As Integer, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal sMsg As String) As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HM_system_font")> _
 Public Shared Function HM_system_font(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal status As Byte) As Integer
 End Function
 '
 <DllImport("multidll", EntryPoint:="HC_getch")> _
 Public Shared Function HC_getch(ByVal port As Integer) As Byte
 End Function
 ''' <summary>
 ''' Writes one raw byte with no framing or checksum. SendCommand calls it once for each byte of a
 ''' frame it has built.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HC_putch")> _
 Public Shared Sub HC_putch(ByVal port As Integer, ByVal cc As Byte)
 End Sub
 ''' <summary>
 ''' The string is marshalled as an ANSI, zero-terminated buffer. The result is typed as
 ''' COMMUNICATION_RETURNCODE, not MODEMFUNCTION_RETURNCODE.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HC_modem_cmd")> _
 Public Shared Function HC_modem_cmd(ByVal port As Integer, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As String, _
       ByVal wait As Integer) As COMMUNICATION_RETURNCODE
 End Function
 'MR320 Serial Port Field Protocol Function
 <DllImport("multidll", EntryPoint:="HM_320_field_port")> _
 Public Shared Function HM_320_field_port(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal data_buf As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Same port, address and ANSI string signature as HM_320_field_port.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_320_record")> _
 Public Shared Function HM_320_record(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal data_buf As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Same signature again; GetInfo gives all three of these calls one shared description.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_320_min_len")> _
 Public Shared Function HM_320_min_len(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal data_buf As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 'RETAIL Function
 <DllImport("multidll", EntryPoint:="HM_autoboot")> _
 Public Shared Function HM_autoboot(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal fn As String) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' A String without MarshalAs still goes out as ANSI, because Ansi is the DllImport default
 ''' character set.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_bar_tab")> _
 Public Shared Function HM_bar_tab(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal str As String) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' The status is a plain Integer; the shown code does not tie it to VOLUME_ENUM.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_buzzer")> _
 Public Shared Function HM_buzzer(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal status As Integer) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Takes only port and address, so it acts on whatever transfer the terminal has in progress.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_cancel_download")> _
 Public Shared Function HM_cancel_download(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Upload counterpart of HM_cancel_download, with the same port and address arguments.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_cancel_upload")> _
 Public Shared Function HM_cancel_upload(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_cold_start")> _
 Public Shared Function HM_cold_start(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_comm_tab")> _
 Public Shared Function HM_comm_tab(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal str As String) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_date_time")> _
 Public Shared Function HM_date_time(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_delete")> _
 Public Shared Function HM_delete(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal file_name As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_dev_tab")> _
 Public Shared Function HM_dev_tab(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As String) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' StringBuilder parameters like this one are output buffers. The caller must give the builder
 ''' enough Capacity before the call, because the native side writes the listing into that space.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_dir")> _
 Public Shared Function HM_dir(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As System.Text.StringBuilder) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Sets CharSet.Ansi explicitly, which matches the default the other declarations rely on.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_dir_ROM", CharSet:=CharSet.Ansi)> _
 Public Shared Function HM_dir_ROM(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As System.Text.StringBuilder) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Blocking form of the transfer: GetInfo says it waits until the whole file is sent.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_download")> _
 Public Shared Function HM_download(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal sour_name As String, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal dest_name As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Starts a packet-by-packet download and returns the file size through lTotalLength. HM_download2
 ''' takes no port or address, so it continues the transfer this call opened.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_download1")> _
 Public Shared Function HM_download1(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal sour_name As String, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal dest_name As String, _
       ByRef lTotalLength As Integer) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Reports progress through the two ByRef counters. GetReturnCodeDescription's text for code 1
 ''' also covers one packet moved, so callers must read 1 from this call as progress rather than
 ''' failure.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_download2")> _
 Public Shared Function HM_download2(ByRef lByteCount As Integer, _
       ByRef lPacketCount As Integer) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_exe_size")> _
 Public Shared Function HM_exe_size(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal size As Integer) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_exec")> _
 Public Shared Function HM_exec(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal file_name As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_exec_file")> _
 Public Shared Function HM_exec_file(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal fn As System.Text.StringBuilder) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' file_length is filled by the native side only through the ByRef pointer; its value is
 ''' meaningful when the returned code reports success.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_file_exist")> _
 Public Shared Function HM_file_exist(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal fn As String, _
       ByRef file_length As Integer) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_firmware_version")> _
 Public Shared Function HM_firmware_version(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal fn As System.Text.StringBuilder) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Both ByRef sizes are written by the native call into caller variables.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_flash_size")> _
 Public Shared Function HM_flash_size(ByVal port As Integer, _
       ByVal address As Byte, _
       ByRef t_size As Integer, _
       ByRef f_size As Integer) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Returns a plain Integer rather than COMMUNICATION_RETURNCODE, so GetReturnCodeDescription does
 ''' not apply directly.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_kermit")> _
 Public Shared Function HM_kermit(ByVal port As Integer, _
       ByVal address As Byte) As Integer
 End Function
 <DllImport("multidll", EntryPoint:="HM_keypad")> _
 Public Shared Function HM_keypad(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal status As Integer) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_MR320_trigger")> _
 Public Shared Function HM_MR320_trigger(ByVal port As Integer, ByVal address As Byte, _
       ByVal status As Integer) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_password")> _
 Public Shared Function HM_password(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As System.Text.StringBuilder) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' databuf receives the polled data and datalen receives its length by reference. Size the
 ''' builder's Capacity before calling.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_poll")> _
 Public Shared Function HM_poll(ByVal port As Integer, _
       ByVal addr As Byte, _
       ByVal databuf As System.Text.StringBuilder, _
       ByRef datalen As Integer) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_power_saving_off")> _
 Public Shared Function HM_power_saving_off(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_power_saving_on")> _
 Public Shared Function HM_power_saving_on(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Five separate sizes come back through ByRef Integers in the order declared here; callers must
 ''' pass them in that same order.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_ram_size")> _
 Public Shared Function HM_ram_size(ByVal port As Integer, _
       ByVal address As Byte, _
       ByRef t_size As Integer, _
       ByRef e_size As Integer, _
       ByRef f_size As Integer, _
       ByRef et_size As Integer, _
       ByRef ef_size As Integer) _
       As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_run")> _
 Public Shared Function HM_run(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal data_buf As String) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_send_data")> _
 Public Shared Function HM_send_data(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal data_buf As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' in_buf goes out as ANSI, and the echoed reply is written into out_buf, which must be sized by
 ''' the caller.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_sendback")> _
 Public Shared Function HM_sendback(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal in_buf As String, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal out_buf As System.Text.StringBuilder) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' n_addr is the new address byte. SendCommand tracks address changes separately through
 ''' NEW_TERMINAL_ADDRESS, and this call does not update that field.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_set_address")> _
 Public Shared Function HM_set_address(ByVal port As Integer, _
       ByVal address As Byte, _
       ByVal n_addr As Byte) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_term_tab")> _
 Public Shared Function HM_term_tab(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As String) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_terminal_id")> _
 Public Shared Function HM_terminal_id(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal str As System.Text.StringBuilder) _
       As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_upload")> _
 Public Shared Function HM_upload(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal sour_name As String, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal dest_name As String) _
       As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_upload_mode")> _
 Public Shared Function HM_upload_mode(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Unlike HM_download1, dest_name here is a StringBuilder, so the native side writes a name back
 ''' into it.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_upload1")> _
 Public Shared Function HM_upload1(ByVal port As Integer, _
       ByVal address As Byte, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal sour_name As String, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal dest_name As System.Text.StringBuilder) _
       As COMMUNICATION_RETURNCODE
 End Function
 ''' <summary>
 ''' Upload twin of HM_download2, with the same counters and the same continuation rule after
 ''' HM_upload1.
 ''' </summary>
 <DllImport("multidll", EntryPoint:="HM_upload2")> _
 Public Shared Function HM_upload2(ByRef lByteCount As Integer, _
       ByRef lPacketCount As Integer) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_ups")> _
 Public Shared Function HM_ups(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 <DllImport("multidll", EntryPoint:="HM_warm_start")> _
 Public Shared Function HM_warm_start(ByVal port As Integer, _
       ByVal address As Byte) As COMMUNICATION_RETURNCODE
 End Function
 '
 '
 Public Const NUL As Char = Chr(&H0) ' Null character
 Public Const SOH As Char = Chr(&H1) ' Start of Header
 Public Const STX As Char = Chr(&H2) ' Start of Text
 Public Const ETX As Char = Chr(&H3) ' End of Text
 Public Const EOT As Char = Chr(&H4) ' End of Transmission
 Public Const ENQ As Char = Chr(&H5) ' Enquiry
 Public Const ACK As Char = Chr(&H6) ' Acknowledgment
 Public Const BEL As Char = Chr(&H7) ' Bell
 Public Const DLE As Char = Chr(&H10) ' Data Link Escape
 Public Const NAK As Char = Chr(&H15) ' Negative Acknowledgment
 Public Const ESC As Char = Chr(&H1B) ' Escape
 '
 Public Enum COMMUNICATION_RETURNCODE As Integer
  Successfully = &H0
  Unsuccesful
  Illegal
  HostGetNAK
  TimeOut
  GetUnknownResponse
  ReturnStringBBCError
  NoDataToBeEnquired
  UserPressEscToBreak
  SetPowerSavingOffFail
  ''' <summary>
  ''' The reset and start reasons run from &amp;H10 to &amp;H16.
  ''' </summary>
  PowerFailure = &H10
  ProcessorExceptionOccurred
  ResetByHost
  UserReset
  ApplicationReset
  ColdStart
  WarmStart
  ''' <summary>
  ''' &amp;H20 to &amp;H22 cover terminal state and parameter errors.
  ''' </summary>
  TerminalInDiagnosticState = &H20
  TerminalAlreadyStart
  InvalidNumberOfParameters
  ''' <summary>
  ''' The file errors run from &amp;H30, so FileExistsOnFlashROM is &amp;H36.
  ''' </summary>
  FileDoesNotExist = &H30
  IllegalFileName
  FileAlreadyExistsUploadFileNameToBeChanged
  FileAlreadyExistsSystemCanNotChangeFileName
  FileOpenError
  NoProgramIsExecuted
  FileExistsOnFlashROM
  ''' <summary>
  ''' Memory errors are &amp;H40 and &amp;H41; UploadMode alone is &amp;H50.
  ''' </summary>
  RAMDiskIsNotEmpty = &H40
  OutOfMemorySize
  UploadMode = &H50
 End Enum
 '
 Public Enum STATUS_ENUM As Integer
  ''' <summary>
  ''' These values run 1000 to 1004 and lie outside the range of COMMUNICATION_RETURNCODE.
  ''' </summary>
  NONE = 1000
  COMPORT_OPENED
  COULD_NOT_OPEN_COMPORT
  COMPORT_CLOSED
  CALLING
 End Enum
 '
 Public Enum VOLUME_ENUM As Integer
  Low = 0
  Medium = 5
  High = 9
 End Enum
 '
 Public Enum BAUDRATE_ENUM As Integer
  ''' <summary>
  ''' These are indexes, not rates: BaudRate_110 is 0 and BaudRate_230400 is 11. HM_OpenCommPort
  ''' receives the index, and GetBaudRate turns it into bits per second.
  ''' </summary>
  Unknown = -1
  BaudRate_110 = 0
  BaudRate_300
  BaudRate_600
  BaudRate_1200
  BaudRate_2400
  BaudRate_4800
  BaudRate_9600
  BaudRate_19200
  BaudRate_38400
  BaudRate_57600
  BaudRate_115200
  BaudRate_230400
 End Enum
 '
 Public Enum FLOWCONTROL_ENUM As Integer
  None = 0
  XonXoff
  CtsRts
 End Enum
 '
 Public Enum COMMUNICATIONMODE_ENUM As Integer
  ''' <summary>
  ''' The values 0 to 2 are the upload save modes HM_set_upload_file_save_mode accepts; NONE and
  ''' DOWNLOAD share the type.
  ''' </summary>
  NONE = -1
  UPLOAD_CREATE_NEW_FILE = 0
  UPLOAD_OVERWRITE_TARGET_FILE = 1
  UPLOAD_APPEND_TO_TARGET_FILE = 2
  DOWNLOAD = 3
 End Enum
 '
 Public Enum MODEMFUNCTION_RETURNCODE As Integer
  ''' <summary>
  ''' The values have gaps: 0 to 4, then 6 to 8, then isolated codes such as 24, 32 and 200.
  ''' </summary>
  OK = 0
  CONNECT
  RING
  NO_CARRIER
  ''' <summary>
  ''' The brackets let the reserved word ERROR serve as a member name; Enum.GetName returns it
  ''' without brackets.
  ''' </summary>
  [ERROR]
  NO_DIALTONE = 6
  BUSY
  NO_ANSWER
  DELAYED = 24
  BLACKLISTED = 32
  FAX = 33
  DATA = 35
  CARRIER = 40
  TIMEOUT = 200
 End Enum
 '
 Public Enum ASCII As Byte
  NUL = &H0
  SOH = &H1
  STX = &H2
  ETX = &H3
  EOT = &H4
  ENQ = &H5
  ACK = &H6
  BEL = &H7
  BS = &H8
  HT = &H9
  LF = &HA
  VT = &HB
  FF = &HC
  CR = &HD
  SO = &HE
  SI = &HF
  DLE = &H10
  DC1 = &H11
  ''' <summary>
  ''' XON repeats DC1's value, so the enum has two names for &amp;H11.
  ''' </summary>
  XON = &H11
  DC2 = &H12
  DC3 = &H13
  ''' <summary>
  ''' XOFF repeats DC3's value in the same way.
  ''' </summary>
  XOFF = &H13
  DC4 = &H14
  NAK = &H15
  SYN = &H16
  ETB = &H17
  CAN = &H18
  EM = &H19
  [SUB] = &H1A
  ESC = &H1B
  FS = &H1C
  GS = &H1D
  RS = &H1E
  US = &H1F
  SP = &H20
  ''' <summary>
  ''' SPC aliases SP; Parse accepts either spelling.
  ''' </summary>
  SPC = &H20
  DEL = &H7F
 End Enum
 '
 Public COMPORT As Integer = 1
 ''' <summary>
 ''' SendCommand sets the high bit of this value to form the address byte, so &amp;H41 becomes
 ''' &amp;HC1.
 ''' </summary>
 Public TERMINAL_ADDRESS As Byte = &H41 'Default ADDRESS = A
 ''' <summary>
 ''' Copied from TERMINAL_ADDRESS when the instance is created. SendCommand overwrites it when it
 ''' sends an address-change command, before any reply arrives.
 ''' </summary>
 Public NEW_TERMINAL_ADDRESS As Byte = TERMINAL_ADDRESS
 ''' <summary>
 ''' Index 7 in BAUDRATE_ENUM, which GetBaudRate maps to 19200.
 ''' </summary>
 Public BAUDRATE As BAUDRATE_ENUM = BAUDRATE_ENUM.BaudRate_19200
 Public DATABITS As Integer = 8
 Public PARITY As System.IO.Ports.Parity = System.IO.Ports.Parity.None
 Public STOPBITS As System.IO.Ports.StopBits = System.IO.Ports.StopBits.One
 ''' <summary>
 ''' FLOWCONTROL_ENUM numbers its modes 0 to 2.
 ''' </summary>
 Public FLOWCONTROL As FLOWCONTROL_ENUM = FLOWCONTROL_ENUM.None
 '
 Public Function GetBaudRate(ByVal Nr As BAUDRATE_ENUM) As Integer
  ' Unknown and undefined values have no case and return the default 0.
  Select Case Nr
   ' Maps an index to a rate, for example BaudRate_19200 (index 7) returns 19200.
   Case BAUDRATE_ENUM.BaudRate_110
    Return 110
   Case BAUDRATE_ENUM.BaudRate_300
    Return 300
   Case BAUDRATE_ENUM.BaudRate_600
    Return 600
   Case BAUDRATE_ENUM.BaudRate_1200
    Return 1200
   Case BAUDRATE_ENUM.BaudRate_2400
    Return 2400
   Case BAUDRATE_ENUM.BaudRate_4800
    Return 4800
   Case BAUDRATE_ENUM.BaudRate_9600
    Return 9600
   Case BAUDRATE_ENUM.BaudRate_19200
    Return 19200
   Case BAUDRATE_ENUM.BaudRate_38400
    Return 38400
   Case BAUDRATE_ENUM.BaudRate_57600
    Return 57600
   Case BAUDRATE_ENUM.BaudRate_115200
    Return 115200
   Case BAUDRATE_ENUM.BaudRate_230400
    Return 230400
  End Select
 End Function
 '
 Public Shared Function GetReturnCodeDescription(ByVal ReturnCode As COMMUNICATION_RETURNCODE, Optional ByVal WithReturnCode As Boolean = True, Optional ByVal HexNotation As Boolean = True, Optional ByVal With0x As Boolean = True) As String
  ' Builds an optional code prefix, then appends the fixed text for the code. With defaults,
  ' TimeOut (4) gives "0x04: Time out", and an undefined 99 gives "0x63: Unknown".
  Dim s As String
  If WithReturnCode Then
   If HexNotation Then
    ' Hex gives no leading zero, so codes below &H10 are padded to two digits, for example "4"
    ' becomes "04".
    s = Hex(ReturnCode).PadLeft(2, "0"c)
    If With0x Then
     s = "0x" & s
    End If
   Else
    ' Enum ToString yields the member name, so this branch gives "TimeOut: Time out" rather than a
    ' decimal number. Only undefined values print as digits.
    s = ReturnCode.ToString.PadLeft(2, " "c)
   End If
   s &= ": "
  Else
   ' With WithReturnCode False, only the text follows, for example "Time out".
   s = ""
  End If
  Select Case ReturnCode
   Case COMMUNICATION_RETURNCODE.Successfully
    s &= "Successfully"
   Case COMMUNICATION_RETURNCODE.Unsuccesful
    ' Code 1 carries two meanings, so the text names both failure and a single transferred packet.
    s &= "Unsuccessful or successflly download/upload one packet"
   Case COMMUNICATION_RETURNCODE.Illegal
    s &= "Illegal command"
   Case COMMUNICATION_RETURNCODE.HostGetNAK
    s &= "Host get NAK"
   Case COMMUNICATION_RETURNCODE.TimeOut
    s &= "Time out"
   Case COMMUNICATION_RETURNCODE.GetUnknownResponse
    s &= "Get unknown response"
   Case COMMUNICATION_RETURNCODE.ReturnStringBBCError
    s &= "Return string BBC error"
   Case COMMUNICATION_RETURNCODE.NoDataToBeEnquired
    s &= "No data to be enquired"
   Case COMMUNICATION_RETURNCODE.UserPressEscToBreak
    s &= "User press ESC to break"
   Case COMMUNICATION_RETURNCODE.SetPowerSavingOffFail
    s &= "Set Power saving off fail"

   Case COMMUNICATION_RETURNCODE.PowerFailure
    s &= "Power failure"
   Case COMMUNICATION_RETURNCODE.ProcessorExceptionOccurred
    s &= "Processor exception occurred"
   Case COMMUNICATION_RETURNCODE.ResetByHost
    s &= "Reset by host"
   Case COMMUNICATION_RETURNCODE.UserReset
    s &= "User reset"
   Case COMMUNICATION_RETURNCODE.ApplicationReset
    s &= "Application reset"
   Case COMMUNICATION_RETURNCODE.ColdStart
    s &= "Cold start"
   Case COMMUNICATION_RETURNCODE.WarmStart
    s &= "Warm start"

   Case COMMUNICATION_RETURNCODE.TerminalInDiagnosticState
    s &= "Terminal in diagnostic state"
   Case COMMUNICATION_RETURNCODE.TerminalAlreadyStart
    s &= "Terminal already start"
   Case COMMUNICATION_RETURNCODE.InvalidNumberOfParameters
    s &= "Invalid number of parameter"

   Case COMMUNICATION_RETURNCODE.FileDoesNotExist
    s &= "File doesn't exist"
   Case COMMUNICATION_RETURNCODE.IllegalFileName
    s &= "Illegal file name"
   Case COMMUNICATION_RETURNCODE.FileAlreadyExistsUploadFileNameToBeChanged
    s &= "File already exist, upload file name to be changed"
   Case COMMUNICATION_RETURNCODE.FileAlreadyExistsSystemCanNotChangeFileName
    s &= "File already exist, system can't change file name"
   Case COMMUNICATION_RETURNCODE.FileOpenError
    s &= "File open error"
   Case COMMUNICATION_RETURNCODE.NoProgramIsExecuted
    s &= "No program is executed"

   Case COMMUNICATION_RETURNCODE.RAMDiskIsNotEmpty
    s &= "RAM disk isn't empty"
   Case COMMUNICATION_RETURNCODE.OutOfMemorySize
    s &= "Out of memory size"

   Case COMMUNICATION_RETURNCODE.UploadMode
    s &= "Upload mode"

   ' Catches every code with no case of its own, including undefined numeric values.
   Case Else
    s &= "Unknown"
  End Select
  Return s
 End Function
 '
 Public Function GetModemFunctionReturnCodeDescription(ByVal ReturnCode As MODEMFUNCTION_RETURNCODE) As String
  ' Concatenating the enum with & uses its numeric value, and underscores in the name become
  ' spaces, so NO_DIALTONE gives "6: NO DIALTONE".
  Return ReturnCode & ": " & System.Enum.GetName(GetType(MODEMFUNCTION_RETURNCODE), ReturnCode).Replace("_", " ")
 End Function
 '
 Public Function GetInfo(ByVal Command As String) As String
  ' Looks up a fixed help text by the exact, case-sensitive method name. Several commands share
  ' the same text, such as the three field port calls and the three communication parameter calls.
  Dim s As String
  Select Case Command
   Case "HC_getch"
    s = "Get one byte (character) from COM port"
   Case "HC_modem_cmd"
    s = "Send string (modem command) & CR and wait"
   Case "HC_modem_cmd_mode"
    s = "Force modem return to command mode (send ""+++"")"
   Case "HC_putch"
    s = "Output one byte (character) to COM port"
   Case "HM_320_field_port"
    s = "MR320 field port setting"
   Case "HM_320_min_len"
    s = "MR320 field port setting"
   Case "HM_320_record"
    s = "MR320 field port setting"
   Case "HM_alarm"
    s = "Alarm"
   Case "HM_autoboot"
    s = "Set auto-execute file name"
   Case "HM_autoboot_rom"
    s = "Set auto-execute FlashROM file name"
   Case "HM_bar_tab"
    s = "Set terminal's bar code symbology"
   Case "HM_buzzer"
    s = "Set terminal's buzzer volume"
   Case "HM_cancel_download"
    s = "Cancel download"
   Case "HM_cancel_upload"
    s = "Cancel upload"
   Case "HM_CloseCommPort"
    s = "Close communication COM port"
   Case "HM_cold_start"
    s = "Set terminal's cold start"
   Case "HM_comm_tab"
    s = "Set terminal's communication parameter"
   Case "HM_date_time"
    s = "Set terminal's date and time"
   Case "HM_delete"
    s = "Delete terminal file"
   Case "HM_dev_tab"
    s = "Set terminal's communication parameter"
   Case "HM_dir"
    s = "Get terminal's directory"
   Case "HM_dir_ROM"
    s = "Get terminal's directory from flash ROM"
   Case "HM_download"
    s = "Downloads file to terminal; waits until completed"
   Case "HM_download1"
    s = "Download first file packet to terminal"
   Case "HM_download1_continue"
    s = "Resume download from last time out pointer"
   Case "HM_download2"
    s = "Download rest of file packets to terminal"
   Case "HM_exe_size"
    s = "Change size of executing area"
   Case "HM_exec"
    s = "Remote execute program"
   Case "HM_exec_file"
    s = "Check the program name currently running on terminal"
   Case "HM_file_exist"
    s = "Check whether specified file is exist in terminal"
   Case "HM_firmware_version"
    s = "Get terminal's firmware version"
   Case "HM_flash_size"
    s = "Get memory size of flash ROM"
   Case "HM_get_ESC_delay"
    s = "Get ESC delay time  (milliseconds)"
   Case "HM_get_NAK_delay"
    s = "Get NAK delay time"
   Case "HM_get_power_saving_return"
    s = "Get Power saving on/off setting return code"
   Case "HM_get_power_saving_status"
    s = "Get Power saving status "
   Case "HM_get_time_out"
    s = "Get current time-out time setting"
   Case "HM_get_upload_file_save_mode"
    s = "Get mode of how to save file uploaded from terminal"
   Case "HM_GetRetryTimes"
    s = "Get retry times for resume down-/upload when time out"
   Case "HM_kermit"
    s = "Enter kermit server mode"
   Case "HM_keypad"
    s = "Set keypad lock status"
   Case "HM_MR320_trigger"
    s = "Set MR320's trigger ON/OFF"
   Case "HM_OpenCommPort"
    s = "Open communication COM port"
   Case "HM_password"
    s = "Remote change supervisor mode password"
   Case "HM_poll"
    s = "Poll data from terminal"
   Case "HM_power_saving_off"
    s = "Turn off terminal's power saving mode"
   Case "HM_power_saving_on"
    s = "Turn on terminal's power saving mode"
   Case "HM_ram_size"
    s = "Get terminal's memory size"
   Case "HM_run"
    s = "Remote execute program (same as HM_exec)"
   Case "HM_send_data"
    s = "Send application data to terminal"
   Case "HM_sendback"
    s = "Send and receive check"
   Case "HM_set_address"
    s = "Change terminal address"
   Case "HM_set_ESC_delay"
    s = "Delay after each ESC command executed."
   Case "HM_set_NAK_delay"
    s = "Delay after NAK response before retry"
   Case "HM_set_power_saving_status"
    s = "For portable terminals 700/870."
   Case "HM_set_time_out"
    s = "Set current time-out period"
   Case "HM_set_upload_file_save_mode"
    s = "Setup how to save file uploaded from terminal"
   Case "HM_SetRetryTimes"
    s = "Set retry times for resume down-/upload when time out"
   Case "HM_show_message"
    s = "Show message to terminal LCD"
   Case "HM_system_font"
    s = "Restore system default 16x8 or 32x16 bitmap font"
   Case "HM_term_tab"
    s = "Set terminal's communication parameter"
   Case "HM_terminal_id"
    s = "Get terminal ID"
   Case "HM_time_delay"
    s = "Delay specify time period"
   Case "HM_upload"
    s = "Uploads file from terminal; waits until completed"
   Case "HM_upload_mode"
    s = "Checks whether terminal has been uploaded or not"
   Case "HM_upload1"
    s = "Upload first file packet from terminal"
   Case "HM_upload1_continue"
    s = "Resume upload from last time out pointer"
   Case "HM_upload2"
    s = "Upload rest of file packets from terminal"
   Case "HM_ups"
    s = "Send UPS off"
   Case "HM_version"
    s = "Get DLL version no."
   Case "HM_warm_start"
    s = "Remote warm-start terminal"
   Case Else
    ' Any name not matched above, including a different letter case, gets this fallback.
    s = "No info available!"
  End Select
  Return s
 End Function
 '
 Public Function SendCommand(ByVal Command As String, _
        Optional ByRef sSent As String = Nothing, _
        Optional ByRef sReceived As String = Nothing, _
        Optional ByRef sSentVerbose As String = Nothing, _
        Optional ByRef sReceivedVerbose As String = Nothing) As COMMUNICATION_RETURNCODE
  '
  ' Send (Stx) Command Bcc Addr   - format
  ' Sends on ASCII level!
  ' returns answer from terminal
  '
  Dim send_buf(BUFFER_SIZE - 1) As Byte
  ' send_buf is reused for the reply. A reply longer than BUFFER_SIZE bytes does not fit in it.
  Dim send_count As Integer
  Dim v As Byte
  '
  Dim BCC, b1, b2, attempts, addr As Integer
  ' The BCC below adds the command length to the byte sum, so cmd_len must be taken from the whole
  ' command text.
  Dim cmd_len As Integer = Command.Length
  Dim started As Boolean
  '
  send_count = 0
  BCC = 0
  ' Setting the high bit turns the default address &H41 into &HC1. This byte ends every framed
  ' command and also enters the checksum.
  addr = TERMINAL_ADDRESS + &H80
  attempts = 0
  '
  If (Command(0) = BEL) Then 'call is before open
   '1. send call
   send_buf(send_count) = ASCII.BEL
   ' A call frame is just BEL followed by the address byte. Command(1) supplies the terminal
   ' letter, so "A" becomes &HC1, and no checksum is sent.
   send_count += 1
   '2. Send Address of Terminal
   send_buf(1) = Asc(Command(1)) + &H80
   send_count += 1
  Else
   ' Framed command: STX, the command bytes, two checksum bytes, then the address byte.
   send_buf(send_count) = ASCII.STX
   send_count += 1
   '1. send command
   '' Fill in send_buf (Skip 1st byte because it is filled with STX)
   For i As Integer = 0 To Command.Length - 1
    ' Each character must be single-byte, because CByte fails on codes above 255.
    send_buf(send_count) = CByte(Asc(Command.Chars(i)))
    ' STX is not included in the sum; only the command bytes, the address byte and the length are.
    BCC += send_buf(send_count)
    send_count += 1
   Next
   'BCC calculation
   BCC += addr
   BCC += cmd_len
   ' Worked example: for command "T" (&H54 = 84) and address &HC1 (193), the sum is 84 + 193 + 1 =
   ' 278, and 278 Mod 256 = 22 (&H16).
   BCC = BCC Mod 256
   ' The checksum is split into high and low nibbles, so 22 gives b1 = 1 and b2 = 6.
   b1 = BCC \ 16
   b2 = BCC Mod 16
   ' ORing each nibble with &H40 makes it a byte from &H40 to &H4F: 1 becomes &H41 and 6 becomes
   ' &H46. The frame for "T" is 02 54 41 46 C1, and BufferToVerbose detects the CS pair by this
   ' &H4x pattern.
   b1 = b1 Or &H40
   b2 = b2 Or &H40
   '
   '2. Send BCC
   send_buf(send_count) = CByte(b1)
   send_count += 1
   send_buf(send_count) = CByte(b2)
   send_count += 1
   '3. Send Address of terminal
   send_buf(send_count) = CByte(addr)
   send_count += 1
   '
  End If
  '
  If Not sSent Is Nothing Then
   ' Passing any non-Nothing string, even an empty one, asks for the hex dump; leaving the
   ' argument out skips it.
   sSent = BufferToString(send_buf, send_count)
  End If
  If Not sSentVerbose Is Nothing Then
   ' The True argument for ShowAsText has no effect in BufferToVerbose, so sent and received bytes
   ' render the same way.
   sSentVerbose = BufferToVerbose(send_buf, send_count, True)
  End If
  '
  'If the new terminal address is set, the buffer attribute is record (0x35).
  'The record data (second parameter) is terminal address (third parameter).
  If (send_buf(2) = &H35) Then
   ' In a framed command send_buf(2) is the command's second character. When that is &H35 ('5'),
   ' the third character is taken as the new address. This happens before sending, so the field
   ' changes even if the terminal rejects the command.
   NEW_TERMINAL_ADDRESS = send_buf(3)
  End If
  '
  'SEND
  For i As Integer = 0 To (send_count - 1)
   ' The frame is written one byte at a time through the native single-byte call.
   HC_putch(COMPORT, send_buf(i))
  Next
  '
  'RECEIVE (into the same buffer)
  send_count = 0
  ' Bytes that arrive before STX are dropped unless they are ACK or NAK, which end the reply at
  ' once.
  started = False
  '
  While True
   ' The counter restarts for each byte, so the wait limit of 50000 polls applies per byte, not
   ' per reply.
   attempts = 0
   Do
    ' The loop below treats &HFF from HC_getch as "no byte yet" and polls again.
    v = HC_getch(COMPORT)
    attempts += 1
   Loop While (v = &HFF And (attempts < 50000)) 'nothing recieved
   ' After 50000 empty polls the reply ends with whatever has been collected so far.
   If attempts = 50000 Then
    Exit While
   End If
   ' Once STX is seen, every following byte is stored, starting with the STX itself.
   If Not started Then
    If v = ASCII.STX Then
     started = True
    ElseIf v = ASCII.ACK Or v = ASCII.NAK Then
     ' A lone ACK or NAK is stored at index 0 and ends the reply.
     send_buf(send_count) = v
     send_count += 1
     Exit While
    End If
   End If
   If started Then
    send_buf(send_count) = v
    send_count += 1
    ' ETX closes a framed reply. The host confirms receipt by sending ACK before returning.
    If v = ASCII.ETX Then
     HC_putch(COMPORT, ASCII.ACK)
     Exit While
    End If
   End If
  End While
  '
  If send_count > 1 Or send_buf(0) = ASCII.ACK Or send_buf(0) = ASCII.NAK Then
   If Not sReceived Is Nothing Then
    'includes Stx, Bcc, Terminal address, Etx
    sReceived = BufferToString(send_buf, send_count)
   End If
   If Not sReceivedVerbose Is Nothing Then
    'includes Stx, Bcc, Terminal address, Etx
    sReceivedVerbose = BufferToVerbose(send_buf, send_count, False)
   End If
  End If
  '
  If send_count > 1 Then
   ' A framed reply is decoded from its third byte onward by Interprete.
   Return Interprete(send_buf)
  Else
   ' A single-byte reply maps ACK to Successfully and NAK to Unsuccesful; no reply, or a reply cut
   ' off after its STX, is a time-out.
   Select Case send_buf(0)
    ' Here send_buf(0) holds either a lone ACK or NAK, or the leftover first byte of the sent
    ' frame.
    Case ASCII.ACK
     Return COMMUNICATION_RETURNCODE.Successfully
    Case ASCII.NAK
     Return COMMUNICATION_RETURNCODE.Unsuccesful
    Case Else
     sReceived = ""
     Return COMMUNICATION_RETURNCODE.TimeOut
   End Select
  End If
  '
 End Function
 '
 Public Function BufferToString(ByVal b() As Byte, ByVal count As Integer) As String
  'Returns received bytes as hex.
  Dim s As String = ""
  '
  For i As Integer = 0 To count - 1
   ' Bytes are written as two-digit upper-case hex separated by spaces, for example 02 54 41 46
   ' C1. Only the first count bytes are used, because the buffer also holds stale data past them.
   If s <> "" Then
    s &= " "
   End If
   s &= Right("0" & Hex(b(i)), 2)
  Next
  Return s
 End Function
 '
 Public Function BufferToVerbose(ByVal b() As Byte, ByVal count As Integer, Optional ByVal ShowAsText As Boolean = False) As String
  'Returns received bytes in verbose text
  Dim s As String = ""
  ' Named control bytes print as their ASCII names. Runs of other bytes print as quoted text, and
  ' a trailing checksum pair prints as <CS=xy>. The sent "T" frame 02 54 41 46 C1 renders as STX
  ' 'T' <CS=16> 'A'.
  Dim s1 As String
  Dim inSingleQuote As Boolean = False
  '
  'answer can contain a second data byte
  Dim bLastCharByteWithHighBit As Boolean = b(count - 1) >= &H80
  Dim bCommandStatusBytePresent As Boolean = False
  If count >= 3 Then
   ' Two bytes from &H40 to &H4F just before the last byte match the checksum encoding SendCommand
   ' uses, so they are labelled as the CS pair.
   If b(count - 3) \ 16 = &H4 And b(count - 2) \ 16 = &H4 Then
    bCommandStatusBytePresent = True
   End If
  End If
  '
  For i As Integer = 0 To count - 1
   ' Returns Nothing for bytes without a member. For aliased values such as &H11 it returns one of
   ' the two names.
   s1 = System.Enum.GetName(GetType(ASCII), b(i))
   If Not s1 Is Nothing Then
    ' A quoted text run is closed before any named byte is written.
    If inSingleQuote Then
     s &= "'"
     inSingleQuote = False
    End If
    If s <> "" Then
     s &= " "
    End If
    s &= s1
   Else
    ' Bytes from &H40 to &H4F have no ASCII member, so a detected CS pair always reaches this
    ' branch.
    If bCommandStatusBytePresent AndAlso (i = count - 3) Then
     If inSingleQuote Then
      s &= "'"
      inSingleQuote = False
     End If
     If s <> "" Then
      s &= " "
     End If
     ' Only the second hex digit of each byte is kept, so &H41 and &H46 become "<CS=16>". Both the
     ' pair and the final byte are handled here, so the loop then stops.
     s1 = "<CS=" & Hex(b(i)).Chars(1)
     s1 &= Hex(b(i + 1)).Chars(1) & ">"
     s &= s1
     If bLastCharByteWithHighBit Then
      s1 = " "
      ' &HC1 minus &H80 is &H41, so the address is shown as 'A'.
      s1 &= "'" & Chr(b(i + 2) - &H80) & "'"
      s &= s1
      Exit For
     Else
      ' Without a high bit, the last byte is expected to be a named control byte such as ETX.
      s1 = System.Enum.GetName(GetType(ASCII), b(i + 2))
      s &= " " & s1
      Exit For
     End If
    ElseIf (i = count - 1) AndAlso bLastCharByteWithHighBit Then
     If inSingleQuote Then
      s &= "'"
      inSingleQuote = False
     End If
     If s <> "" Then
      s &= " "
     End If
     ' Handles an address byte at the end when no CS pair was detected.
     s1 &= "'" & Chr(b(i) - &H80) & "'"
     s &= s1
     Exit For
    End If
    s1 = Chr(b(i))
    ' Consecutive plain bytes join one quoted run; the opening quote is written only for the first
    ' of them.
    If Not inSingleQuote Then
     If s <> "" Then
      s &= " "
     End If
     s &= "'"
     inSingleQuote = True
    End If
    s &= s1
   End If
  Next
  '
  Return s
 End Function
 '
 Private Function Interprete(ByRef b() As Byte) As COMMUNICATION_RETURNCODE
  '
  Select Case Chr(b(2))
   ' Reply layout is STX at b(0) and the reply type at b(2). Any case that does not return, STX
   ' included, leaves the function with the Integer default 0, which is Successfully.
   Case MultiDLL.STX
    'stream answer
   Case "P"c
    ' The byte after the 'P' marker is returned as the numeric code, so &H04 would mean TimeOut.
    Return b(3)
  End Select
  '
 End Function
 '
 Private Function Parse(ByVal sIn As String) As String
  ' Named characters can be entered in single quotes, e.g. 'SOH'.
  ' STX and ETX will be added by calling routine.
  ' Alternative: Character code can be entered directly,
  ' e.g. 7 for SOH, 2 for STX etc.
  'returns empty-string on error
  Dim s, s1 As String
  ' Example: "STX 'AB' 7" produces Chr(2) & "AB" & Chr(7). STX is parsed by name, AB is copied
  ' from the quotes, and 7 is parsed as a numeric enum value.
  Dim i As Integer
  '
  s = ""
  ' Trimming lets the first Chars(0) test see the first real token.
  sIn = Trim(sIn)
  Do
   ' Only the first character of the remaining input decides how the next token is read.
   Select Case sIn.Chars(0)
    Case "'"
     sIn = sIn.Substring(1)
     ' InStr counts from 1, so i - 1 is the length of the quoted text and Substring(i) starts just
     ' past the closing quote.
     i = InStr(sIn, "'")
     If i = 0 Then
      Return ""
     End If
     s &= sIn.Substring(0, i - 1)
     ' Spaces after a single-quoted run are dropped so the next token starts cleanly.
     sIn = sIn.Substring(i).TrimStart
    Case ControlChars.Quote
     sIn = sIn.Substring(1)
     i = InStr(sIn, ControlChars.Quote)
     If i = 0 Then
      Return ""
     End If
     s &= sIn.Substring(0, i - 1)
     ' Unlike the single-quote case, the rest is not trimmed here.
     sIn = sIn.Substring(i)
    Case Else
     ' A bare token runs up to the next space, or to the end when no space is left.
     i = InStr(sIn, " ")
     If i = 0 Then
      s1 = sIn
     Else
      s1 = sIn.Substring(0, i - 1)
     End If
     Try
      ' Enum.Parse is case-sensitive and also accepts digit strings. Any name or number it rejects
      ' makes the whole result an empty string.
      s &= Chr(System.Enum.Parse(GetType(ASCII), s1))
     Catch ex As Exception
      Return ""
     End Try
     ' The last bare token ends the loop directly, because nothing remains after it.
     If i = 0 Then
      Exit Do
     End If
     ' Drops the token and its following space, leaving the rest for the next pass.
     sIn = sIn.Substring(i)
   End Select
  Loop Until sIn = ""
  '
  Return s
 End Function
 '
End Class
