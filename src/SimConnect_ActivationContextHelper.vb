' Wraps the Win32 activation-context API so that native code loaded afterwards resolves
' side-by-side assemblies from a manifest. CreateContext builds a context from a manifest path and
' an assembly directory, then stores its handle in the instance. ActivateContext pushes that
' context and returns a cookie, which DeactivateContext needs to pop it. ReleaseContext, Clear or
' Dispose free the handle. Failures are reported through ByRef dwError, taken from
' GetLastWin32Error, instead of exceptions.
Imports System
Imports System.Runtime.InteropServices


Public Class SimConnect_ActivationContextHelper
    Implements IDisposable
    ''' <summary>
    ''' Sequential layout keeps the field order of the native ACTCTX structure, which CreateActCtx
    ''' reads by position.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
   Public Structure ACTCTX
        Public cbSize As Int32
        Public dwFlags As UInt32
        Public lpSource As String
        Public wProcessorArchitecture As UInt16
        Public wLangId As UInt16
        Public lpAssemblyDirectory As String
        Public lpResourceName As String
        Public lpApplicationName As String
    End Structure
    ''' <summary>
    ''' Zero means no context is held, and Clear tests for it before releasing.
    ''' </summary>
    Private _activationContextHandle As IntPtr = IntPtr.Zero
    Private disposed As Boolean = False

    <DllImport("KERNEL32", SetLastError:=True)> _
   Private Shared Function CreateActCtx(ByRef actctx As ACTCTX) As IntPtr
    End Function

    <DllImport("KERNEL32", SetLastError:=True)> _
   Private Shared Function ActivateActCtx(ByVal hActCtx As IntPtr, ByRef lpCookie As IntPtr) As Boolean
    End Function

    <DllImport("KERNEL32", SetLastError:=True)> _
   Private Shared Function DeactivateActCtx(ByVal dwFlags As UInt32, ByVal lpCookie As IntPtr) As Boolean
    End Function

    <DllImport("KERNEL32")> _
   Private Shared Function ReleaseActCtx(ByVal hActctx As IntPtr) As Boolean
    End Function

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Clear runs only on the first call, so a repeated Dispose does not release again.
        If Not Me.disposed Then
            Me.Clear()
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Clear()
        If _activationContextHandle <> IntPtr.Zero Then
            ReleaseActCtx(_activationContextHandle)
            _activationContextHandle = IntPtr.Zero
        End If
    End Sub

    Public Sub New()
        _activationContextHandle = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' dwError is written only when the native call reports failure; if an exception is caught, it
    ''' keeps the caller's value.
    ''' </summary>
    Public Function CreateContext(ByVal manifestPath As String, ByVal rootfolder As String, ByRef dwError As UInt32) As Boolean
        Const ACTCTX_FLAG_ASSEMBLY_DIRECTORY_VALID As UInt32 = &H4
        Dim actCtx As ACTCTX = New ACTCTX()

        ' cbSize must equal the marshaled size so the API can tell which structure layout it was
        ' given.
        actCtx.cbSize = Marshal.SizeOf(GetType(ACTCTX))

        actCtx.dwFlags = 0
        actCtx.lpSource = manifestPath
        actCtx.lpAssemblyDirectory = rootfolder

        ' Flag &H4 tells CreateActCtx to honour lpAssemblyDirectory, and it replaces the 0 set
        ' above.
        actCtx.dwFlags = ACTCTX_FLAG_ASSEMBLY_DIRECTORY_VALID

        Try
            _activationContextHandle = CreateActCtx(actCtx)
            ' On failure CreateActCtx returns INVALID_HANDLE_VALUE (-1) instead of throwing.
            If _activationContextHandle = New IntPtr(-1) Then
                dwError = CUInt(Marshal.GetLastWin32Error())
                _activationContextHandle = IntPtr.Zero
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ActivateContext(ByRef dwError As UInt32) As IntPtr
        ' If activation fails the cookie stays zero, and the caller must pass a successful cookie
        ' back to DeactivateContext.
        Dim cookie As IntPtr = IntPtr.Zero
        Try
            If Not ActivateActCtx(_activationContextHandle, cookie) Then dwError = CUInt(Marshal.GetLastWin32Error())
        Catch ex As Exception

        End Try
        Return cookie
    End Function

    Public Function DeactivateContext(ByVal cookie As IntPtr, ByRef dwError As UInt32) As Boolean
        Try
            If DeactivateActCtx(0, cookie) Then Return True
            dwError = CUInt(Marshal.GetLastWin32Error())
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ReleaseContext(ByRef dwError As UInt32) As Boolean
        Try
            ' The result of ReleaseActCtx is not checked, so this returns True unless the call
            ' throws, and dwError is never set.
            ReleaseActCtx(_activationContextHandle)
            _activationContextHandle = IntPtr.Zero
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
