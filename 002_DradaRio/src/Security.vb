Option Strict Off
Option Explicit On
Imports IxriLin
Imports System.ServiceModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

Module Security

    Private Const CASE_SENSITIVE_PASSWORD As Boolean = False

    ''' <summary>
    ''' Returns strText exactly as given and never reads strPwd, so the output equals the input.
    ''' </summary>
    Public Function EncryptText(ByVal strText As String, ByVal strPwd As String) As String
        Try
            Return strText

        Catch ex As Exception

            ' Adds the function name to the source for the log entry; after logging, the function
            ' ends without a Return and so yields Nothing.
            Dim Source As String = ex.Source.ToString() + " | Security.EncryptText"
            WebService.LogError("Alerter", ex.ToString, ex.Message, Source)

        End Try


    End Function

    ''' <summary>
    ''' Also returns strText unchanged, so passing text through EncryptText and then DecryptText
    ''' gives back the original string.
    ''' </summary>
    Public Function DecryptText(ByVal strText As String, ByVal strPwd As String) As String
        Try

            Return strText

        Catch ex As Exception

            Dim Source As String = ex.Source.ToString() + " | Security.DecryptText"
            WebService.LogError("Alerter", ex.ToString, ex.Message, Source)

        End Try

    End Function


End Module
