' Stores passwords in the Windows Credential Manager through the advapi32 credential functions.
' Both register methods follow the same path. Each deletes any entry of its credential type under
' the target, copies the password as UTF-16 bytes into unmanaged memory and points a CREDENTIAL
' structure at it. It then calls CredWrite, frees the memory, and reports failure as a message box
' and a False result rather than an exception. CredentialExists looks only for the domain-password
' type, so it finds entries from RegisterWindowsCredential but not from RegisterGenericCredential.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Text

Public Class CredentialManager

    ' CRED_TYPE定数
    Private Const CRED_TYPE_DOMAIN_PASSWORD As Integer = 2
    Private Const CRED_TYPE_GENERIC As Integer = 1

    Private Const CRED_PERSIST_LOCAL_MACHINE As Integer = 2
    Private Const CRED_PERSIST_ENTERPRISE As Integer = 3

    ''' <summary>
    ''' Field order and types follow the native Unicode CREDENTIAL layout, because the structure is
    ''' marshaled field by field in sequence; reordering or retyping one field shifts every later
    ''' field the API reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure CREDENTIAL
        Public Flags As UInteger
        Public Type As UInteger
        Public TargetName As String
        Public Comment As String
        Public LastWritten As FILETIME
        Public CredentialBlobSize As UInteger
        ''' <summary>
        ''' Points to unmanaged bytes owned by the register methods; the buffer must stay allocated
        ''' until CredWrite returns and is freed right after.
        ''' </summary>
        Public CredentialBlob As IntPtr
        Public Persist As UInteger
        Public AttributeCount As UInteger
        Public Attributes As IntPtr
        Public TargetAlias As String
        Public UserName As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FILETIME
        Public dwLowDateTime As UInteger
        Public dwHighDateTime As UInteger
    End Structure

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CredWrite(ByRef credential As CREDENTIAL, flags As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CredRead(target As String, type As Integer, flags As Integer, ByRef pCredential As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CredDelete(targetName As String, type As UInteger, flags As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Sub CredFree(buffer As IntPtr)
    End Sub

    ' 資格情報が存在するか確認
    Public Shared Function CredentialExists(target As String) As Boolean
        Dim pCred As IntPtr = IntPtr.Zero
        ' Type 2 limits the check to domain-password entries, so a generic entry with the same
        ' target name still gives False.
        Dim result = CredRead(target, CRED_TYPE_DOMAIN_PASSWORD, 0, pCred)
        ' The credential that CredRead allocated is released at once; only its existence is used.
        If result Then CredFree(pCred)
        Return result
    End Function

    Public Shared Function RegisterWindowsCredential(host As String, user As String, pass As String) As Boolean
        Try
            Try
                ' The Boolean result is not checked, so a target with no existing entry does not
                ' stop the write that follows.
                CredDelete(host, CRED_TYPE_DOMAIN_PASSWORD, 0)
            Catch
            End Try
            user = host & "\" & user
            ' UTF-16 gives two bytes per character, so a 5-character password yields a 10-byte
            ' blob; CredentialBlobSize carries this byte count, not the character count.
            Dim passBytes = Encoding.Unicode.GetBytes(pass)
            Dim passPtr = Marshal.AllocCoTaskMem(passBytes.Length)
            Marshal.Copy(passBytes, 0, passPtr, passBytes.Length)

            Dim cred = New CREDENTIAL With {
                .Type = CRED_TYPE_DOMAIN_PASSWORD,
                .TargetName = host,
                .UserName = user,
                .CredentialBlob = passPtr,
                .CredentialBlobSize = passBytes.Length,
                .Persist = CRED_PERSIST_ENTERPRISE, ' ← 正しい永続化設定
                .Flags = 0,
                .Comment = "Windows credential for iCV network share",
                .TargetAlias = Nothing,
                .AttributeCount = 0,
                .Attributes = IntPtr.Zero
            }

            Dim result = CredWrite(cred, 0)
            ' Read immediately after CredWrite so the code belongs to that call and not to the
            ' memory release that follows.
            Dim errorCode As Integer = Marshal.GetLastWin32Error()
            ' Freed on both success and failure, before the result is examined.
            Marshal.FreeCoTaskMem(passPtr)

            If Not result Then
                ' The exception is caught just below, so callers see only False plus a message
                ' box, never the Win32Exception itself.
                Throw New Win32Exception(errorCode, String.Format("CredWrite failed with error code: {0}", errorCode))
            End If

            Return result
        Catch ex As Exception
            MessageBox.Show(String.Format("Windows資格情報の登録に失敗しました: {0}", ex.Message))
            Return False
        End Try
    End Function

    ' 単一の資格情報を登録する
    Public Shared Function RegisterGenericCredential(targetName As String, user As String, pass As String) As Boolean
        Try
            Try
                ' 既存の資格情報を削除
                CredDelete(targetName, CRED_TYPE_GENERIC, 0)
            Catch
                ' 資格情報が存在しない場合は例外が発生するため、無視して続行
            End Try

            ' Same encoding and buffer ownership as in RegisterWindowsCredential, but the user
            ' name is stored exactly as passed, without a host prefix.
            Dim passBytes = Encoding.Unicode.GetBytes(pass)
            Dim passPtr = Marshal.AllocCoTaskMem(passBytes.Length)
            Marshal.Copy(passBytes, 0, passPtr, passBytes.Length)

            Dim cred = New CREDENTIAL With {
                .Type = CRED_TYPE_GENERIC,
                .TargetName = targetName,
                .UserName = user,
                .CredentialBlob = passPtr,
                .CredentialBlobSize = passBytes.Length,
                .Persist = CRED_PERSIST_ENTERPRISE, ' ← 正しい永続化設定
                .Flags = 0,
                .Comment = "Generic credential for application",
                .TargetAlias = Nothing,
                .AttributeCount = 0,
                .Attributes = IntPtr.Zero
            }

            Dim result = CredWrite(cred, 0)
            Dim errorCode As Integer = Marshal.GetLastWin32Error()
            Marshal.FreeCoTaskMem(passPtr)

            If Not result Then
                Throw New Win32Exception(errorCode, String.Format("CredWrite failed with error code: {0}", errorCode))
            End If

            Return result
        Catch ex As Exception
            MessageBox.Show(String.Format("汎用資格情報の登録に失敗しました: {0}", ex.Message))
            Return False
        End Try
    End Function

End Class
