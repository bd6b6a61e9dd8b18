Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel

''' <summary>
''' A short example: a caller's device description, its commands in one CCommandList, and what the
''' list's calls return.
''' </summary>
Public Module Program

  ''' <summary>
  ''' Joins the IDs in the list's own order, separated by ", ". For an empty list the array is
  ''' declared with upper bound -1, which makes it empty, and the result is an empty string.
  ''' </summary>
  Public Function Ids(ByVal aList As CCommandList) As String
    Dim astrIDs(aList.Count - 1) As String
    Dim i As Integer
    For i = 0 To aList.Count - 1
      astrIDs(i) = aList(i).ID
    Next
    Return String.Join(", ", astrIDs)
  End Function

  ''' <summary>
  ''' Keeps the keys in the order they are given, since the order checks depend on that order. The
  ''' tests use this helper as well.
  ''' </summary>
  Public Function TransIds(ByVal ParamArray astrKeys() As String) As CProcessTransIdList
    Dim aList As New CProcessTransIdList
    For Each strKey As String In astrKeys
      aList.Add(New CProcessTransId(strKey))
    Next
    Return aList
  End Function

  Sub Main()
    ' One description holds every definition, and each CCommand below opens it, reads it and
    ' closes it in turn.
    Dim aDesc As New CDeviceDesc
    ' ID, type, read priority, write priority, parameters by server key ("KEY=VALUE": constant).
    aDesc.Define("READ_TEMP", CCommand.eType.ctRead, 5, 0, "TEMP", "STATUS")
    aDesc.Define("READ_STATUS", CCommand.eType.ctRead, 8, 0, "STATUS")
    ' MODE=AUTO makes MODE a constant of WRITE_SETPOINT with the value "AUTO", while SETPOINT
    ' remains settable.
    aDesc.Define("WRITE_SETPOINT", CCommand.eType.ctWrite, 0, 3, "SETPOINT", "MODE=AUTO")
    aDesc.Define("LIMITS", CCommand.eType.ctReadWrite, 2, 4, "LOW", "HIGH")
    aDesc.Define("UNIT", CCommand.eType.ctRead, 0, 0, "UNIT")

    Dim aList As New CCommandList
    For Each strID As String In New String() {"READ_TEMP", "READ_STATUS", "WRITE_SETPOINT", "LIMITS"}
      aList.Add(New CCommand(CCommand.eClass.ccDevice, aDesc, strID))
    Next
    ' UNIT is added with the pseudo class, and its description gives it no priority in either
    ' direction.
    aList.Add(New CCommand(CCommand.eClass.ccPseudo, aDesc, "UNIT"))
    Console.WriteLine("Commands: " & Ids(aList))

    Dim aStatus As New CProcessTransId("STATUS")
    ' Both READ_TEMP and READ_STATUS carry STATUS, and READ_STATUS has the higher read priority, 8
    ' against 5.
    Console.WriteLine("GetCommands(STATUS, read): " & Ids(aList.GetCommands(aStatus, CCommand.eType.ctRead, False)))

    Dim aSetpoint As New CProcessTransId("SETPOINT")
    Dim aMode As New CProcessTransId("MODE")
    Console.WriteLine("SetValue(SETPOINT, 21.5): " & aList.SetValue(aSetpoint, New CProcessValue(21.5)))
    Console.WriteLine("GetValue(SETPOINT): " & aList.GetValue(aSetpoint).ToString())
    ' MODE is a constant, and the tests expect a constant to refuse a value (see K), so MODE
    ' should still read AUTO afterwards.
    Console.WriteLine("SetValue(MODE, MANUAL): " & aList.SetValue(aMode, New CProcessValue("MANUAL")))
    Console.WriteLine("GetValue(MODE): " & aList.GetValue(aMode).ToString())

    ' LOW belongs to LIMITS (read priority 2) and TEMP to READ_TEMP (5), so LOW is named before
    ' the command with the higher priority, the order the tests expect to fail with a warning.
    Console.WriteLine("SatisfyTransIdOrder(LOW, TEMP; read): " & aList.SatisfyTransIdOrder(TransIds("LOW", "TEMP"), CCommand.eType.ctRead))
    Console.WriteLine("CoversTransIdList(TEMP, SETPOINT, UNIT): " & aList.CoversTransIdList(TransIds("TEMP", "SETPOINT", "UNIT")))
    ' No command has the server key PRESSURE.
    Console.WriteLine("CoversTransIdList(TEMP, PRESSURE): " & aList.CoversTransIdList(TransIds("TEMP", "PRESSURE")))
    ' With one cost per parameter, as the tests expect, the five commands give 2 + 1 + 2 + 2 + 1 =
    ' 8.
    Console.WriteLine("CalcMetric: " & aList.CalcMetric())

    Dim nRows As Integer
    Dim nCols As Integer
    Dim strDump As String = aList.Dump(nRows, nCols)
    Console.WriteLine("Dump (" & nRows & " rows, " & nCols & " columns):")
    ' Dump separates its rows with vbCr, so each vbCr is turned into a console line break.
    Console.WriteLine(strDump.Replace(vbCr, Environment.NewLine))
  End Sub

End Module
