Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.Sockets
Imports System

Public Structure PhoneAddress
    Public AddressType As SMS_ADDRESS_TYPE
    Public Address() As Char
End Structure

Public Class SMS
    Private Structure TEXT_PROVIDER_SPECIFIC_DATA
        Dim dwMessageOptions As Long
        Dim psMessageClass As PROVIDER_SPECIFIC_MESSAGE_CLASS
        Dim psReplaceOption As PROVIDER_SPECIFIC_REPLACE_OPTION
    End Structure

    ''' <summary>
    ''' The members are numbered from 0 in declared order, and that number is what the native call
    ''' receives, so the order must not change.
    ''' </summary>
    Private Enum SMS_DATA_ENCODING
        SMSDE_OPTIMAL
        SMSDE_GSM
        SMSDE_UCS2
    End Enum

    ''' <summary>
    ''' SmsOpen returns zero on success and hands the handle back through the ByRef argument.
    ''' </summary>
    <DllImport("sms.dll")> _
    Private Shared Function SmsOpen(ByVal ptsMessageProtocol As String, ByVal dwMessageModes As Integer, _
        ByRef psmshHandle As IntPtr, ByVal phMessageAvailableEvent As IntPtr) As IntPtr
    End Function

    <DllImport("sms.dll")> _
    Private Shared Function SmsSendMessage(ByVal smshHandle As IntPtr, ByVal psmsaSMSCAddress As Integer, _
          ByVal psmsaDestinationAddress As IntPtr, ByVal pstValidityPeriod As Integer, ByVal pbData As IntPtr, _
          ByVal dwDataSize As Integer, ByVal pbProviderSpecificData As Byte(), _
          ByVal dwProviderSpecificDataSize As Integer, ByVal smsdeDataEncoding As Integer, _
          ByVal dwOptions As Integer, ByVal psmsmidMessageID As Integer) As IntPtr
    End Function

    <DllImport("sms.dll")> _
    Private Shared Function SmsClose(ByVal smshHandle As IntPtr) As IntPtr
    End Function

    ' constant for providing appropriate option setings when calling smsopen and smssend message 
    Private Shared SMS_MSGTYPE_TEXT As String = "Microsoft Text SMS Protocol"
    Private Shared SMS_MODE_SEND As Long = 2  ' open the message store as a sender 
    Private Shared SMS_OPTION_DELIVERY_NONE As Long = 0 'message is to be sent, but no confirmation is required
    Private Shared SMS_OPTION_DELIVERY_NO_RETRY As Long = 1 'Inhibit the provider's default retry mechanism.
    Private Const SMS_MAX_ADDRESS_LENGTH As Integer = 256 ' wide characters in an SMS_ADDRESS's address field
    Private Shared PS_MESSAGE_OPTION_NONE As Long = 0  'no message options could be specified with the function call SmsGetSMSProviderData and used as the value dwMessageSpecOptions in the TEXT_PROVIDER_SPECIFIC_DATA   

    ''' <summary>
    ''' The position of each member is its native value, so the members must not be reordered.
    ''' </summary>
    Public Enum PROVIDER_SPECIFIC_MESSAGE_CLASS
        PS_MESSAGE_CLASS0
        PS_MESSAGE_CLASS1
        PS_MESSAGE_CLASS2
        PS_MESSAGE_CLASS3
    End Enum

    Private Enum PROVIDER_SPECIFIC_REPLACE_OPTION
        PSRO_NONE
        PSRO_REPLACE_TYPE1
        PSRO_REPLACE_TYPE2
        PSRO_REPLACE_TYPE3
        PSRO_REPLACE_TYPE4
        PSRO_REPLACE_TYPE5
        PSRO_REPLACE_TYPE6
        PSRO_REPLACE_TYPE7
        PSRO_RETURN_CALL
        PSRO_DEPERSONALIZATION
    End Enum

    Public Structure MsgSize
        Public MsgSz As Integer
    End Structure

    Public Structure ProviderDataSize
        Public ProvDataSize As Integer
    End Structure

    ''' <summary>
    ''' Opens a connection, sends one message and closes it. Returns True only when SmsSendMessage
    ''' returns zero. Errors are shown in a message box rather than thrown.
    ''' </summary>
    Public Shared Function SendMessage(ByVal sPhoneNumber As String, ByVal sMessage As String) As Boolean
        Dim smshHandle As IntPtr = IntPtr.Zero
        Dim hMessageAvailableEvent As IntPtr = IntPtr.Zero
        Dim result As IntPtr

        Dim hAddress As IntPtr = IntPtr.Zero
        Dim hText As IntPtr = IntPtr.Zero

        ' An upper bound of 12 gives 13 zeroed bytes, and only 12 of them are declared to the send
        ' call.
        Dim providerspecificdata(12) As Byte

        Dim opResult As Boolean = False

        Try
            ' open an SMS connection before sending any SMSs
            result = SmsOpen(SMS_MSGTYPE_TEXT, SMS_MODE_SEND, smshHandle, IntPtr.Zero)
            ' Throwing skips the send, but the close below still runs.
            If result.ToInt32() <> 0 Then
                Throw New Exception("Could not open SMS.")
            End If

            ' prepare address string from  phone number
            Dim AddressType As Byte() = System.BitConverter.GetBytes(0)
            Dim PhoneAddress As Byte() = System.Text.Encoding.Unicode.GetBytes(sPhoneNumber)
            ' The whole SMS_ADDRESS: the 4-byte type and a zero-filled field of 256 wide characters,
            ' 516 bytes in all.
            Dim byDestinationAddress(AddressType.Length + SMS_MAX_ADDRESS_LENGTH * 2 - 1) As Byte
            Array.Copy(AddressType, 0, byDestinationAddress, 0, AddressType.Length)
            Array.Copy(PhoneAddress, 0, byDestinationAddress, AddressType.Length, PhoneAddress.Length)

            'get reference to hlocal memory big enough for address
            hAddress = Marshal.AllocHLocal(byDestinationAddress.Length)
            'copy address into hlocal
            System.Runtime.InteropServices.Marshal.Copy(byDestinationAddress, 0, hAddress, _
                            byDestinationAddress.Length)

            ' converts the smstext to a Unicode Byte array
            Dim TextBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(sMessage)
            ' this will reserve a block of HLocal Memory
            hText = Marshal.AllocHLocal(TextBytes.Length)
            'Copy SMS Text into an Hlocal Buffer
            System.Runtime.InteropServices.Marshal.Copy(TextBytes, 0, hText, TextBytes.Length)

            ' Passes the handle of an opened SMS ServiceProvider to send the message , 
            '   we pass in HLOCAL buffer referring to the destination address and hlocal buffer referring to the message string
            result = SmsSendMessage(smshHandle, 0, hAddress, 0, hText, TextBytes.Length, providerspecificdata, 12, SMS_DATA_ENCODING.SMSDE_OPTIMAL, SMS_OPTION_DELIVERY_NONE, 0)
            ' Any nonzero result leaves opResult False.
            If result = IntPtr.Zero Then
                opResult = True
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try

        ' Close SMS after job completion
        Try
            ' Runs even when SmsOpen failed, in which case smshHandle may still be zero.
            result = SmsClose(smshHandle)
            Marshal.FreeHLocal(hAddress)
            Marshal.FreeHLocal(hText)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try

        Return opResult

    End Function

End Class
