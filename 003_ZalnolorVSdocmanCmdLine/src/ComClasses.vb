' Declares the COM message-filter interface and a filter that the program installs on its thread
' while it drives Visual Studio through automation. Register installs a new filter and Revoke
' removes it. Both ignore the result code and the previous filter. While the filter is installed,
' COM consults these callbacks for incoming calls, for rejected outgoing calls and for messages
' that arrive while a call is pending.
Imports System
Imports System.Runtime.InteropServices

<ComImport(), Guid("00000016-0000-0000-C000-000000000046"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Interface IOleMessageFilter
    ''' <summary>
    ''' PreserveSig makes each method hand its raw result code to COM instead of turning it into an
    ''' exception.
    ''' </summary>
    <PreserveSig()> _
    Function HandleInComingCall(ByVal dwCallType As Int32, ByVal hTaskCaller As IntPtr, ByVal dwTickCount As Int32, ByVal lpInterfaceInfo As IntPtr) As Int32
    <PreserveSig()> _
    Function RetryRejectedCall(ByVal hTaskCallee As IntPtr, ByVal dwTickCount As Int32, ByVal dwRejectType As Int32) As Int32
    <PreserveSig()> _
    Function MessagePending(ByVal hTaskCallee As IntPtr, ByVal dwTickCount As Int32, ByVal dwPendingType As Int32) As Int32
End Interface

Class MessageFilter
    Implements IOleMessageFilter

    <System.Runtime.InteropServices.DllImport("Ole32.dll")> Private Shared Function CoRegisterMessageFilter(ByVal newFilter As IOleMessageFilter, ByRef oldFilter As IOleMessageFilter) As Int32
    End Function

    Shared Sub Register()
        Dim newFilter As IOleMessageFilter = New MessageFilter()
        Dim oldFilter As IOleMessageFilter = Nothing
        CoRegisterMessageFilter(newFilter, oldFilter)
    End Sub

    Shared Sub Revoke()
        Dim oldFilter As IOleMessageFilter = Nothing
        CoRegisterMessageFilter(Nothing, oldFilter)
    End Sub

    Private Function HandleInComingCall(ByVal dwCallType As Int32, ByVal hTaskCaller As System.IntPtr, ByVal dwTickCount As Int32, ByVal lpInterfaceInfo As System.IntPtr) As Int32 Implements IOleMessageFilter.HandleInComingCall
        Return 0
    End Function 'HandleInComingCall

    ''' <summary>
    ''' Under the filter contract, -1 cancels the rejected call and a value below 100 retries it at
    ''' once, so only a rejection of type 2 is retried.
    ''' </summary>
    Private Function RetryRejectedCall(ByVal hTaskCallee As System.IntPtr, ByVal dwTickCount As Int32, ByVal dwRejectType As Int32) As Int32 Implements IOleMessageFilter.RetryRejectedCall
        If (dwRejectType = 2) Then
            Return 99
        End If
        Return -1
    End Function 'RetryRejectedCall

    Private Function MessagePending(ByVal hTaskCallee As System.IntPtr, ByVal dwTickCount As Int32, ByVal dwPendingType As Int32) As Int32 Implements IOleMessageFilter.MessagePending
        Return 2
    End Function 'MessagePending

End Class 'MessageFilter
