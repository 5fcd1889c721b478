Imports System.Collections.Specialized
Imports System.IO

Public Class CodeProfiler

#Region "Proprietà private"

  Private Shared _fileName As String
  Private Shared _calls As StringDictionary
  Private Shared _enabled As Boolean

#End Region

  Public Shared ReadOnly Property Enabled() As Boolean
    Get
      Return _enabled
    End Get
  End Property

  ''' <summary>
  ''' Nome del file di output che conterrà il report del profiling.
  ''' </summary>
  ''' <returns>path completo del file di output</returns>
  ''' <remarks>In caso di path impostato a stringa "" o Nothing
  ''' verrà utilizzato un path temporaneo.</remarks>
  Public Shared Property FileName() As String
    Get
      Return _fileName
    End Get
    Set(ByVal value As String)
      _fileName = value
    End Set
  End Property

  Public Shared Sub Prof_Start()
    Try
      ' A restart first writes the running session's totals to its current file.
      If _enabled Then Prof_End()
      Dim tmpFile As String = Path.Combine(Path.GetTempPath(), "CodeProfiler.dat")

      ' Prendi nome file se definito altrimenti temporaneo
      _fileName = If(String.IsNullOrEmpty(_fileName), Path.GetTempFileName, _fileName)

      ' Ricorda file temporaneo creato
      File.WriteAllText(tmpFile, _fileName)

      ' Inizializza lista chiamate e flag attivazione monitoring
      _calls = New StringDictionary
      _enabled = True

      If Debugger.IsAttached Then
        Dim logFileName As String = "c:\logs\ram.log"
        If Not Directory.Exists("c:\logs") Then
          Directory.CreateDirectory("c:\logs")
        Else
          ' An existing log is replaced by one holding only the start line. Otherwise
          ' Prof_EndMethod creates it on first write.
          If File.Exists(logFileName) Then
            File.Delete(logFileName)
            File.WriteAllText(logFileName, String.Format("{0} > Inizio Controlli Estesi{1}", Date.Now.ToString("HH:mm:ss.fff"), vbCrLf))
          End If
        End If
      End If
    Catch
      ' Ignora errori
    End Try
  End Sub

  Public Shared Sub Prof_StartMethod()
    Try
      If Not _enabled Then Exit Sub

      Dim stack As String = FormattedStack()
      If _calls.ContainsKey(stack) Then
        _calls(stack) = _calls(stack) & "|*" & Date.Now.Ticks.ToString
      Else
        ' Each entry is kept as "count;totalMs" followed by one "|*ticks" per pending start, so
        ' the first start stores "0;0|*" plus the current ticks.
        _calls.Add(stack, "0;0|*" & Date.Now.Ticks.ToString)
      End If
    Catch
      ' Ignora errori
    End Try
  End Sub

  Public Shared Sub Prof_EndMethod(ByVal param As String)
    Dim callStack As String, endTime As Long, startTime As Long, splitTime() As String, _
        splitEndTime() As String, _
        calledTimes As Integer
    Dim logFileName As String, msg As String, dtm As Date
    Dim processMemory As Long

    Try
      If Not _enabled Then Exit Sub

      callStack = FormattedStack()

      If _calls.ContainsKey(callStack) Then
        ' ho trovato evento "start method" precedente

        ' Stop Time
        endTime = Date.Now.Ticks

        ' fine esecuzione
        splitTime = _calls(callStack).Split(";"c)
        calledTimes = Convert.ToInt32(splitTime(0))
        splitEndTime = splitTime(1).Split("|"c)
        ' For "2;15.5|*5000000|*6000000", calledTimes is 2, splitEndTime is {"15.5", "*5000000",
        ' "*6000000"}: the last start is the one of the method ending now (a recursive call ends
        ' before its caller), and Substring(1) drops the "*" before parsing its ticks.
        startTime = Convert.ToInt64(splitEndTime(splitEndTime.Length - 1).Substring(1))

        ' Totale tempo esecuzione; gli altri avvii restano in sospeso
        splitEndTime(0) = String.Format("{0}", Convert.ToDouble(splitEndTime(0) _
                                                           ) + (New TimeSpan(endTime - startTime)).TotalMilliseconds)
        _calls(callStack) = String.Format("{0};{1}", _
                                          calledTimes + 1, _
                                          String.Join("|", splitEndTime, 0, splitEndTime.Length - 1))
      End If

      processMemory = Process.GetCurrentProcess.WorkingSet64
      If Debugger.IsAttached Then
        logFileName = "c:\logs\ram.log"
        msg = "{0} > {1}({2}) - {3} - {4:n0}{5}"
        dtm = DateTime.Now
        If Not File.Exists(logFileName) Then
          File.WriteAllText(logFileName, String.Format(msg, _
                                                       dtm.ToString("HH:mm:ss.fff"), callStack, _
                                                       param, _calls(callStack), processMemory, vbCrLf))
        Else
          File.AppendAllText(logFileName, String.Format(msg, _
                                                              dtm.ToString("HH:mm:ss.fff"), _
                                                              callStack, _
                                                              param, _calls(callStack), _
                                                              processMemory, vbCrLf))
        End If
      End If
    Catch
      ' Ignora errori
    End Try
  End Sub

  Public Shared Function Prof_End() As String

    Try
      If _enabled Then
        ' Each line is "name;count;totalMs". The file is appended to, so sessions sharing a file
        ' add up.
        For Each Call_Key As String In _calls.Keys
          WriteLine(String.Format("{0};{1}", Call_Key, _calls(Call_Key)))
        Next

        ' Semaforo off...
        _enabled = False

        Return _fileName
      Else
        Return String.Empty
      End If
    Catch
      ' Ignora errori
      Return String.Empty
    End Try
  End Function

  Private Shared Function FormattedStack() As String
    ' Estrai chiamante
    Dim st As New StackTrace(2)
    ' Skipping two frames drops this function and the Prof_ method that called it, so frame 0 is
    ' the profiled method. Only its name is kept, so same-named methods share one entry.
    Return st.GetFrame(0).GetMethod().Name
  End Function

  Private Shared Sub WriteLine(ByVal line As String)
    Using w As StreamWriter = File.AppendText(_fileName)
      w.WriteLine(line)
    End Using
  End Sub

End Class
