' Protects byte arrays with the Windows DPAPI functions in crypt32.dll so that only the same
' Windows user can unprotect them later, with no extra entropy and no prompt. Protect and
' Unprotect both pass through Transform. Transform copies the managed bytes into unmanaged memory,
' calls the native function, and copies the result into a new managed array. It frees both buffers
' whether or not the call succeeds. A failed native call becomes a Win32Exception that carries the
' Windows error code.
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class WindowsDpapi
    ''' <summary>
    ''' Sequential layout mirrors the native DATA_BLOB, which is a 32-bit byte count followed by a
    ''' pointer to the bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure DataBlob
        Public Length As Integer
        Public Data As IntPtr
    End Structure

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error in Transform read the failure code that this
    ''' call leaves behind.
    ''' </summary>
    <DllImport("crypt32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CryptProtectData(ByRef input As DataBlob,
                                             description As String,
                                             optionalEntropy As IntPtr,
                                             reserved As IntPtr,
                                             prompt As IntPtr,
                                             flags As Integer,
                                             ByRef output As DataBlob) As Boolean
    End Function

    <DllImport("crypt32.dll", SetLastError:=True)>
    Private Shared Function CryptUnprotectData(ByRef input As DataBlob,
                                               description As IntPtr,
                                               optionalEntropy As IntPtr,
                                               reserved As IntPtr,
                                               prompt As IntPtr,
                                               flags As Integer,
                                               ByRef output As DataBlob) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function LocalFree(memory As IntPtr) As IntPtr
    End Function

    Public Shared Function Protect(plain As Byte()) As Byte()
        Return Transform(plain, True)
    End Function

    Public Shared Function Unprotect(encrypted As Byte()) As Byte()
        Return Transform(encrypted, False)
    End Function

    ''' <summary>
    ''' Runs CryptProtectData or CryptUnprotectData for the current user without UI. The input blob
    ''' is allocated here and the output blob by the system, so each is freed its own way.
    ''' </summary>
    Private Shared Function Transform(data As Byte(), protect As Boolean) As Byte()
        Const UiForbidden As Integer = 1
        ' A Nothing array throws here when Length is read, before any memory is allocated.
        Dim input As New DataBlob With {.Length = data.Length, .Data = Marshal.AllocHGlobal(data.Length)}
        Dim output As New DataBlob()
        Try
            Marshal.Copy(data, 0, input.Data, data.Length)
            If Not If(protect,
                      CryptProtectData(input, Nothing, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, UiForbidden, output),
                      CryptUnprotectData(input, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, UiForbidden, output)) Then
                Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
            End If
            ' The array is sized from the byte count the system returns; for example, a count of 0
            ' declares result(-1), which is an empty array.
            Dim result(output.Length - 1) As Byte
            Marshal.Copy(output.Data, result, 0, output.Length)
            Return result
        Finally
            ' The zero check skips LocalFree while output.Data still holds its initial zero, for
            ' example when Marshal.Copy threw before the native call ran.
            If output.Data <> IntPtr.Zero Then LocalFree(output.Data)
            Marshal.FreeHGlobal(input.Data)
        End Try
    End Function
End Class
