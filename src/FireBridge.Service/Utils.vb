' Stateless shared helpers: disposal that swallows errors, string defaults, trimming and padding,
' an MD5 hex digest, splitting SQL scripts at marker comments, JSON serialization, exception text
' that follows inner exceptions, Unix-millisecond timestamps, and halving a log file once it grows
' past about 20 MB. No helper keeps data between calls, so they can be called in any order.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

Public Module Utils
   ''' <summary>
   ''' Disposes el if present and swallows any exception Dispose throws, so cleanup never interrupts
   ''' the caller.
   ''' </summary>
   Public Sub Release(ByVal el As IDisposable)
      Try
         If el Is Nothing Then Exit Sub
         el.Dispose()
      Catch
      End Try
   End Sub

   Public Function IfEmptyThen(ByVal value As String, ByVal defaultValue As String) As String
      If String.IsNullOrWhiteSpace(value) Then Return defaultValue
      Return value
   End Function

   ''' <summary>
   ''' Hashes the UTF-16 little-endian bytes of value, so the digest differs from one taken over
   ''' UTF-8 text; the 16-byte hash becomes 32 lowercase hex characters.
   ''' </summary>
   Public Function GetMD5(ByVal value As String) As String
      Dim hash As MD5
      hash = MD5.Create
      Dim data = hash.ComputeHash(Encoding.Unicode.GetBytes(value))
      Dim s = New StringBuilder
      For i = 0 To data.Length - 1
         s.Append(data(i).ToString("x2"))
      Next
      Return s.ToString
   End Function

   ''' <summary>
   ''' Splits a script into batches at lines that start, after trimming, with either marker; marker
   ''' lines are dropped and each kept line ends in CRLF. Lines A, marker, B give batches A and B,
   ''' and whitespace-only batches, such as between two adjacent markers, are skipped.
   ''' </summary>
   Public Function SplitSQL(ByVal pSQL As String) As List(Of String)
      ' Listing vbCrLf first makes a CRLF pair count as one break rather than two, so no extra
      ' empty line appears.
      Dim splitted = pSQL.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
      Dim ret As New List(Of String)
      Dim current As String = ""
      For Each line In splitted
         If line.Trim().StartsWith("/**[EXECUTE-THIS]*/") Or line.Trim().StartsWith("/**[SQL-BLOCK]*/") Then
            If Not String.IsNullOrWhiteSpace(current) Then ret.Add(current)
            current = ""
         Else
            current += line & vbCrLf
         End If

      Next
      If Not String.IsNullOrWhiteSpace(current) Then ret.Add(current)
      Return ret
   End Function

   Public Function GetMachineName() As String
      Return System.Environment.MachineName
   End Function

   Public Function ToJson(data As Object) As String
      Return JsonConvert.SerializeObject(data)
   End Function

   ''' <summary>
   ''' Appends the message, cut to 1000 characters, and the stack trace for the exception and then
   ''' each inner exception in turn; any failure while formatting yields an empty string.
   ''' </summary>
   Public Function ExceptionToString(exception As Exception) As String
      Try
         Dim exStr = New StringBuilder
         exStr.Append("Exception:" & vbCrLf)
         exStr.Append(TrimToSize(exception.Message))
         exStr.Append(exception.StackTrace)
         Dim inner = exception.InnerException
         While inner IsNot Nothing
            exStr.Append(vbCrLf & "Inner Exception:" & vbCrLf)
            exStr.Append(TrimToSize(inner.Message))
            exStr.Append(inner.StackTrace)
            inner = inner.InnerException
         End While
         Return exStr.ToString()
      Catch
         Return ""
      End Try
   End Function

   Private Function TrimToSize(str As String) As String
      If str IsNot Nothing AndAlso str.Length > 1000 Then
         Return str.Substring(0, 1000)
      Else
         Return str
      End If
   End Function

   ''' <summary>
   ''' Year-first, fixed-width 24-hour layout, so strings from this format sort in time order as
   ''' text.
   ''' </summary>
   Public Function DateToString(dateTime As DateTime) As String
      Return dateTime.ToString("yyyy-MM-dd HH:mm:ss")
   End Function

   ''' <summary>
   ''' Null becomes empty, then anything longer than size is cut: "abcdef" with size 4 gives "abcd".
   ''' </summary>
   Public Function TrimToLength(str As String, size As Integer) As String
      Dim _ret As String
      If str Is Nothing Then
         _ret = ""
      Else
         _ret = str
      End If
      If _ret.Length > size Then _ret = _ret.Substring(0, size)
      Return _ret
   End Function

   ''' <summary>
   ''' Null becomes empty, then shorter strings are right-padded with spaces and longer ones are
   ''' returned whole: "ab" with size 4 gives "ab" followed by two spaces.
   ''' </summary>
   Public Function PadToSize(str As String, size As Integer) As String
      Dim _ret As String
      If str Is Nothing Then
         _ret = ""
      Else
         _ret = str
      End If
      If _ret.Length < size Then _ret = _ret.PadRight(size)
      Return _ret
   End Function

   ''' <summary>
   ''' Puts prefix before the first line and after each Environment.NewLine, so "a", newline, "b"
   ''' with prefix "&gt; " gives "&gt; a", newline, "&gt; b".
   ''' </summary>
   Public Function PrefixLines(str As String, prefix As String) As String
      Return prefix & str.Replace(System.Environment.NewLine, System.Environment.NewLine & prefix)
   End Function

   ''' <summary>
   ''' Once the file exceeds 20 decimal megabytes, it keeps only the second half of its lines: with
   ''' 101 lines, 50 are skipped and the last 51 remain. Any error, including a missing file, is
   ''' swallowed.
   ''' </summary>
   Public Sub ReduceLogFile(fileName As String)
      Try
         SyncLock fileName
            Dim fi As New System.IO.FileInfo(fileName)
            ' Divides by 1000 twice, so the limit of 20 means 20,000,000 bytes.
            Dim size As Double = fi.Length / 1000 / 1000
            If size > 20 Then
               Dim lines As New List(Of String)(System.IO.File.ReadAllLines(fileName))
               lines = lines.Skip((lines.Count \ 2)).ToList()
               System.IO.File.WriteAllLines(fileName, lines)
            End If
         End SyncLock
      Catch
      End Try
   End Sub

   Public Function GetUnixTimestamp() As Long
      Return DateTimeOffset.UtcNow.ToUnixTimeMilliseconds
   End Function

   ''' <summary>
   ''' Milliseconds since the Unix epoch at now minus timeSpan: a one-minute span gives a value
   ''' 60000 below GetUnixTimestamp at the same instant.
   ''' </summary>
   Public Function GetUnixTimestampAgo(timeSpan As TimeSpan) As Long
      Return CLng(DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() - timeSpan.TotalMilliseconds)
   End Function

   Public Function GetAssemblyVersion() As String
      Return Assembly.GetExecutingAssembly().GetName.Version.ToString()
   End Function

End Module
