Option Strict Off
Option Explicit Off
Imports System.Runtime.InteropServices

Public Class clsIdle

    Private Declare Function GetLastInputInfo Lib "User32.dll" _
      (ByRef lii As LASTINPUTINFO) As Boolean

    ''' <summary>
    ''' cbSize must hold the structure's byte size (8, two Integers) before the call, and dwTime
    ''' receives the tick count of the last input.
    ''' </summary>
    Structure LASTINPUTINFO
        Public cbSize As Integer
        Public dwTime As Integer
    End Structure

    'Will retrieve the iding time in ticks
    Public Shared ReadOnly Property IdleTimeInTicks() As Integer
        Get
            Dim retVal As Integer
            Dim lii As New LASTINPUTINFO
            Try
                lii.cbSize = Marshal.SizeOf(lii)
                If GetLastInputInfo(lii) Then
                    ' Subtracting as Long and masking with &HFFFFFFFF keeps the result right after
                    ' TickCount wraps negative: now -2147483000, last 2147483000 gives
                    ' -4294966000, masked to 1296 ms.
                    retVal = (CLng(Environment.TickCount) - lii.dwTime) And &HFFFFFFFFL
                End If
            Catch ex As Exception

                Dim Source As String = ex.Source + " | cldIdle.IdleTimeInTicks"

            Finally
                lii = Nothing
            End Try
            Return retVal
        End Get
    End Property

    Public Shared ReadOnly Property IdleTimeInSecs() As Integer
        Get
            Dim retVal As Integer
            Dim lii As New LASTINPUTINFO
            Try
                lii.cbSize = Marshal.SizeOf(lii)
                ' If the call returns False, retVal keeps its default of 0, the same value the
                ' Catch sets.
                If GetLastInputInfo(lii) Then
                    ' FormatNumber rounds the seconds to a two-decimal string that is converted
                    ' back to Integer on assignment, so 1296 ms becomes "1.30" and then 1.
                    retVal = FormatNumber(((CLng(Environment.TickCount) - lii.dwTime) And &HFFFFFFFFL) / 1000, 2)
                End If
            Catch ex As Exception

                Dim Source As String = ex.Source + " | cldIdle.IdleTimeInSecs"
                retVal = 0

            Finally
                lii = Nothing
            End Try
            Return retVal
        End Get
    End Property

End Class
