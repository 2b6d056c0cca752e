' Records an exception as a call to the spInsertErrorLog stored procedure with the current logon,
' message, source, method and stack trace. If building or running that call throws, it writes the
' same details to a text file beside the executable instead, and only that fallback uses
' intUserId.
Imports System.IO
Public Class ErrorLog

    Private strPageUrl As String
    Private strInnerException As String
    Private strStackTrace As String
    ''' <summary>
    ''' Appears in the fallback file name and in its body.
    ''' </summary>
    Private intUserId As Integer

    Sub LogError(ByVal objEx As Exception)

        Dim objdb As New EvlavelData.KHData

        ' Declared with upper bound 4, so the array holds exactly the five parameters assigned
        ' below.
        Dim params(4) As System.Data.OleDb.OleDbParameter
        Try
            params(0) = New System.Data.OleDb.OleDbParameter("@CurrentLogOn", objdb.CurrentLogon)
            params(1) = New System.Data.OleDb.OleDbParameter("@ExceptionMessage", objEx.Message)
            params(2) = New System.Data.OleDb.OleDbParameter("@Source", objEx.Source)
            ' TargetSite can be Nothing, for example for an exception that was never thrown, so an
            ' empty string is sent instead of calling ToString on it.
            If Not objEx.TargetSite Is Nothing Then
                params(3) = New System.Data.OleDb.OleDbParameter("@MethodName", objEx.TargetSite.ToString())
            Else
                params(3) = New System.Data.OleDb.OleDbParameter("@MethodName", String.Empty)
            End If

            params(4) = New System.Data.OleDb.OleDbParameter("@StackTrace", objEx.StackTrace)
            'Calling procedure to log exception
            objdb.ExecuteNonQuery("spInsertErrorLog", params, True)
        Catch ex As Exception
            ' The name joins the user id with year, month, day, hour, minute and millisecond, each
            ' as an unpadded number, and is placed in the folder returned by EvlavelExePath.
            Dim filename As String = "LOGUserID" & intUserId & "Date" & DateTime.Now.Year.ToString() & DateTime.Now.Month.ToString() & DateTime.Now.Day.ToString & DateTime.Now.Hour.ToString & DateTime.Now.Minute.ToString & DateTime.Now.Millisecond.ToString() & ".txt"
            filename = (New EvlavelData.KHData()).EvlavelExePath() + "\" + filename
            If Not File.Exists(filename) Then
                Dim fs As FileStream = File.Create(filename)
                fs.Close()
            End If
            'write the error in the log file
            Using sw As New StreamWriter(filename)
                sw.WriteLine("This is the current Error Logged Time : ")
                sw.WriteLine("---------------------------------------------")
                sw.WriteLine(DateTime.Now)
                sw.WriteLine()
                sw.WriteLine()
                sw.WriteLine("This is the current Logged UserID : ")
                sw.WriteLine("-------------------------------------------")
                sw.WriteLine(intUserId.ToString())
                sw.WriteLine()
                sw.WriteLine()
                sw.WriteLine("This is the current Error Message : ")
                sw.WriteLine("--------------------------------------------")
                sw.Write(objEx.Message)
                sw.WriteLine()
                sw.WriteLine()
                sw.WriteLine("This is the current Source Error Log : ")
                sw.WriteLine("-------------------------------------------")
                sw.WriteLine(objEx.Source)
                sw.WriteLine()
                sw.WriteLine()
                sw.WriteLine("This is the current TargetSite Error Log : ")
                sw.WriteLine("-----------------------------------------------")
                sw.WriteLine(objEx.TargetSite)
                sw.WriteLine()
                sw.WriteLine()
                sw.WriteLine("This is the current StackTrace Error Log : ")
                sw.WriteLine("-----------------------------------------------")
                sw.Write(objEx.StackTrace)

            End Using
        End Try
    End Sub

End Class
