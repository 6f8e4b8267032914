' Writes diagnostic messages only when Configuration.Current.Debug is on. Each message goes to the
' console with a full date-time stamp and into the current HTTP response with a time-only stamp.
' Each output sits in its own empty Try, so a missing response does not stop the console write or
' the caller.
Option Strict On
Option Explicit On 

Imports System.Web

Namespace Debugging

    Friend Class Debugger

        Friend Shared Sub Write(ByVal message As String, ByVal level As DebugLevel)

            ' DebugLevel.None suppresses output even while debugging is enabled.
            If level = DebugLevel.None Then Return

            If Configuration.Current.Debug Then

                Try
                    ' Write to console
                    Dim currentTime As DateTime = DateTime.Now
                    Console.WriteLine(currentTime.ToString("yyyy-MM-dd HH:mm:ss.ffff") & " " & message)
                Catch

                End Try
                Try
                    ' Write on screen
                    System.Web.HttpContext.Current.Response.Write(DateTime.Now.ToString("HH:mm:ss.ffff") & ": " & message & BR_TAG)
                    System.Web.HttpContext.Current.Response.Flush()
                Catch

                End Try

            End If

        End Sub


        Friend Shared Sub Write(ByVal message As String)

            Write(message, DebugLevel.Normal)

        End Sub


    End Class

End Namespace
