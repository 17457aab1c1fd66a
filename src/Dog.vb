' Defines status codes, a message-box reporter for them, and native declarations for INI-file
' access and a USB key device. CheckErr maps one status integer to a Chinese dialog and stays
' silent on success. Codes 0 to 6 and -1 to -7 have named constants, while -8 is handled only as a
' bare literal. Five of the seven device functions take a handle as their first argument.
Imports System.Math

Module Dog

#Region "常量定义"
    ''' <summary>
    ''' Codes 0 to 6 are the device's own statuses. CheckErr gives each non-zero one its own message
    ''' and shows nothing for 0.
    ''' </summary>
    Public Const OP_OK = 0       ' 通信操作成功
    Public Const MODE_ERR = 1          ' 工作模式或输入参数非法
    Public Const EEPROM_ERR = 2        ' 写EEPROM错误
    Public Const PIN_ERR = 3           ' PIN码错误或通讯加密失败
    Public Const CHK_ZERO = 4          ' PIN校验码已为0，即不可减
    Public Const PARA_ERR = 5          ' 输入参数非法
    Public Const CMD_ERR = 6           ' 该通信命令没有定义

    '/ 以下为动态库操作的错误码
    Public Const SEND_ERR = -1            ' 发送数据错
    Public Const REC_ERR = -2             ' 接收数据错
    Public Const EN_ERR = -3              ' 加密错
    Public Const DE_ERR = -4              ' 解密错
    Public Const READ_ERR = -5            ' 读数据错
    Public Const OPEN_ERR = -6            ' 已经有设备打开，无须再次打开
    Public Const OPENNOT_ERR = -7         ' 未打开设备


#End Region
    ''' <summary>
    ''' Reports a status through a modal message box and returns key, which is never reassigned
    ''' after its first value, so the result does not depend on st. With no As clause, the result is
    ''' typed Object.
    ''' </summary>
    Public Function CheckErr(ByVal st As Integer)
        Dim key
        key = ""
        Select Case st
            ' Success falls through without a dialog, so callers can pass every status here
            ' without checking for 0 first.
            Case OP_OK

            Case MODE_ERR
                '设置失败时，返回的整数
                MsgBox("对不起权限不够,请重新操作！", MsgBoxStyle.Information, "信息提示")
            Case EEPROM_ERR
                MsgBox("对不起，写据失败！", MsgBoxStyle.Information, "信息提示")
            Case PIN_ERR
                MsgBox("对不起，校验PIN密码失败！", MsgBoxStyle.Information, "信息提示")
            Case CHK_ZERO
                MsgBox("对不起，没有校验次数(已烧死)！", MsgBoxStyle.Information, "信息提示")
            Case PARA_ERR
                MsgBox("对不起，参数错误！", MsgBoxStyle.Information, "信息提示")
            Case CMD_ERR
                MsgBox("对不起，操作失败！", MsgBoxStyle.Information, "信息提示")

            Case SEND_ERR
                MsgBox("对不起，发送数据失败！", MsgBoxStyle.Information, "信息提示")
            Case REC_ERR
                MsgBox("对不起，接收数据失败！", MsgBoxStyle.Information, "信息提示")
            Case EN_ERR
                MsgBox("对不起，加密失败！", MsgBoxStyle.Information, "信息提示")
            Case DE_ERR
                MsgBox("对不起，解密失败！", MsgBoxStyle.Information, "信息提示")
            Case READ_ERR
                MsgBox("对不起，读数据出错！", MsgBoxStyle.Information, "信息提示")
            Case OPEN_ERR
                MsgBox("对不起，设备已打开！", MsgBoxStyle.Information, "信息提示")
            Case OPENNOT_ERR
                MsgBox("对不起，设备未打开！", MsgBoxStyle.Information, "信息提示")
            ' -8 has no named constant, so it is matched as a literal and reported as a wrong
            ' password.
            Case -8
                MsgBox("密码错误！", MsgBoxStyle.Information, "信息提示")
            ' Any other value, such as 7 or -9, gets a generic message with the number appended,
            ' so 7 shows the text followed by 7.
            Case Else
                MsgBox("对不起，未知错误码！" & st, MsgBoxStyle.Information, "信息提示")
        End Select

        Return key
    End Function
#Region "公用模块声明函数"
    '获取私有资源段中的小整数值
    Public Declare Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal nDefault As Long, _
         ByVal lpFileName As String) As Long

    '获取私有资源段中的字符
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal lpDefault As String, _
         ByVal lpReturnedString As String, _
         ByVal nSize As Long, _
         ByVal lpFileName As String) As Long

    '把某字符写到私有资源文件
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal lpString As String, _
         ByVal lpFileName As String) As Long


#End Region


#Region "USB Key外挂函数声明"
    ''' <summary>
    ''' Each ByRef Byte parameter hands the native code the address of that one byte, so passing an
    ''' array element exposes the buffer starting there. DevRead pairs that address with StartAdd
    ''' and nBuffLen.
    ''' </summary>
    Public Declare Function FindDev Lib "NT124.dll" _
    (ByRef PidData As Byte) As Integer
    Public Declare Function OpenDev Lib "NT124.dll" _
    (ByRef PidData As Byte, ByVal Index As Integer) As Integer
    Public Declare Function DevRead Lib "NT124.dll" _
    (ByVal handle As Integer, ByVal StartAdd As Integer, ByRef ReadBuff As Byte, ByVal nBuffLen As Integer) As Integer
    Public Declare Function GetDID Lib "NT124.dll" _
    (ByVal handle As Integer, ByRef DidData As Byte) As Integer
    Public Declare Function VerifyUserPassword Lib "NT124.dll" _
    (ByVal handle As Integer, ByRef UserPassword As Byte, ByVal nLen As Integer) As Integer
    Public Declare Function GetPID Lib "NT124.dll" _
    (ByVal handle As Long, ByRef PidData As Byte) As Integer
    Public Declare Function CloseDev Lib "NT124.dll" _
    (ByVal handle As Long) As Integer

#End Region
End Module
