Option Strict On
Option Explicit On 

Imports ICS.Libraries.ProcessModel

''' <summary>
''' One test for each job of the library, then the rules that the jobs rest on. Every command is
''' made from the example's CDeviceDesc, and lists are shown and trans IDs made by its Program.
''' </summary>
Public Class CCommandListTests

  ''' <summary>
  ''' One description serves every test, and each command built from it opens it and closes it
  ''' again.
  ''' </summary>
  Private m_Desc As New CDeviceDesc

  ''' <summary>
  ''' A and A2 differ only in their ID so ties can be tested. B shares T with A. C sits between B
  ''' and A in read priority. W holds the constant K=7.
  ''' </summary>
  Public Sub New()
    ' ID, type, read priority, write priority, parameters by server key ("KEY=VALUE": constant).
    m_Desc.Define("A", CCommand.eType.ctRead, 1, 0, "T")
    m_Desc.Define("A2", CCommand.eType.ctRead, 1, 0, "T")
    m_Desc.Define("B", CCommand.eType.ctRead, 5, 0, "T", "U")
    m_Desc.Define("C", CCommand.eType.ctRead, 3, 0, "X")
    m_Desc.Define("W", CCommand.eType.ctWrite, 9, 2, "U", "K=7")
    m_Desc.Define("RW", CCommand.eType.ctReadWrite, 5, 9, "X", "Y")
    m_Desc.Define("PS", CCommand.eType.ctRead, 0, 0, "Z")
  End Sub

  '-----------------------------------------------------------------------

  ' PS is made a pseudo command, every other ID a device command.
  Private Function Cmd(ByVal astrID As String) As CCommand
    Dim aClass As CCommand.eClass = CCommand.eClass.ccDevice
    If astrID = "PS" Then
      aClass = CCommand.eClass.ccPseudo
    End If
    Return New CCommand(aClass, m_Desc, astrID)
  End Function

  Private Function MakeList(ByVal ParamArray astrIDs() As String) As CCommandList
    Dim aList As New CCommandList
    For Each strID As String In astrIDs
      aList.Add(Cmd(strID))
    Next
    Return aList
  End Function

  Private Shared Function TransId(ByVal astrKey As String) As IProcessTransId
    Return New CProcessTransId(astrKey)
  End Function

  ' The check's result, then what it wrote to the trace log.
  Private Shared Function Traced(ByVal aCheck As Func(Of Boolean)) As String
    ' Warnings are written to standard error, so the check runs with Console.Error pointed at a
    ' StringWriter. Finally restores the old writer even if the check throws. "True:" means the
    ' check passed and wrote nothing.
    Dim aOld As IO.TextWriter = Console.Error
    Dim aLog As New IO.StringWriter
    Console.SetError(aLog)
    Try
      Return aCheck().ToString() & ":" & aLog.ToString()
    Finally
      Console.SetError(aOld)
    End Try
  End Function

  '-----------------------------------------------------------------------
  ' The jobs

  <Fact>
  Public Sub CommandIsReadFromItsDescriptionAndClosesIt()
    ' The caller chooses the class, so W is built as a pseudo command here.
    Dim aCommand As New CCommand(CCommand.eClass.ccPseudo, m_Desc, "W")
    Assert.False(m_Desc.IsOpen)
    Assert.Equal("W", aCommand.ID)
    Assert.Equal(CCommand.eType.ctWrite, aCommand.Type)
    Assert.Equal(CCommand.eClass.ccPseudo, aCommand.Class)
    ' Priority(True) gives the write priority, 2, and Priority(False) the read priority, 9.
    Assert.Equal(2, aCommand.Priority(True))
    Assert.Equal(9, aCommand.Priority(False))
    Assert.Equal("K", aCommand.GetParameter(1).ServerKey)
    Assert.Equal("7", aCommand.GetValue(1).ToString())
    ' An unknown ID throws, and the message names that ID.
    Dim aEx As ArgumentException = Assert.Throws(Of ArgumentException)(Function() New CCommand(CCommand.eClass.ccDevice, m_Desc, "NONE"))
    Assert.Contains("NONE", aEx.Message)
  End Sub

  <Fact>
  Public Sub ListAddsCommandsListsAndOneClassAndRefusesDuplicateIds()
    Dim aList As New CCommandList
    Assert.True(aList.Add(Cmd("A")))
    ' The second A is refused because its ID is already in the list.
    Assert.False(aList.Add(Cmd("A")))
    Dim aOther As CCommandList = MakeList("B", "PS")
    Assert.True(aList.Add(CCommand.eClass.ccPseudo, aOther))
    ' Adding aOther again is refused, since its IDs are already present.
    Assert.False(aList.Add(aOther))
    Assert.True(aList.Add(Cmd("RW")))
    Assert.Equal("A, PS, B, RW", Ids(aList))
    Assert.Equal(4, aList.Count)
    ' An index past the last command gives Nothing rather than throwing.
    Assert.Null(aList(4))
    ' The read-write command is mapped for both directions.
    Assert.Equal("RW", Ids(aList.GetCommands(CCommand.eType.ctWrite)))
    ' B and RW tie at read priority 5 and keep their list order, while A's priority of 1 puts it
    ' last.
    Assert.Equal("B, RW, A", Ids(aList.GetCommands(CCommand.eType.ctRead)))
  End Sub

  <Fact>
  Public Sub FindGivesTheIndexOfAnIdOrCommand()
    Dim aList As CCommandList = MakeList("A", "B")
    Assert.Equal(1, aList.Find("B"))
    Assert.Equal(0, aList.Find(Cmd("A")))
    Assert.Equal(-1, aList.Find("C"))
    Assert.Equal(-1, aList.Find(String.Empty))
  End Sub

  <Fact>
  Public Sub FindByTransIdSearchesInPriorityOrFromStorageOrder()
    Dim aList As CCommandList = MakeList("A", "B", "C")
    ' Priority order is B, C, A: the start counts positions in it, the result is the index.
    Assert.Equal(New Integer() {1, 0}, aList.Find(TransId("T"), CCommand.eType.ctRead, 0))
    Assert.Equal(New Integer() {0, 0}, aList.Find(TransId("T"), CCommand.eType.ctRead, 1))
    ' No command is of the write type, so the result is {-1, -1}.
    Assert.Equal(New Integer() {-1, -1}, aList.Find(TransId("T"), CCommand.eType.ctWrite, 0))
    Assert.Equal(New Integer() {0, 0}, aList.FindNonPrior(TransId("T"), 0))
    ' Storage order from index 1 reaches B, where U is parameter 1.
    Assert.Equal(New Integer() {1, 1}, aList.FindNonPrior(TransId("U"), 1))
  End Sub

  <Fact>
  Public Sub GetCountOfCountsAReadWriteCommandInBothDirections()
    Dim aList As CCommandList = MakeList("A", "RW", "PS")
    ' A counts once and RW counts in both directions, so reads give 1 + 1 = 2 and read-write gives
    ' 1 + 2 = 3.
    Assert.Equal(2, aList.GetCountOf(CCommand.eClass.ccDevice, CCommand.eType.ctRead))
    Assert.Equal(3, aList.GetCountOf(CCommand.eClass.ccDevice, CCommand.eType.ctReadWrite))
    Assert.Equal(1, aList.GetCountOf(CCommand.eClass.ccPseudo, CCommand.eType.ctRead))
    Assert.Equal(0, aList.GetCountOf(CCommand.eClass.ccPseudo, CCommand.eType.ctWrite))
    ' A sealed list still counts its commands.
    Assert.Equal(2, aList.GetCommands(CCommand.eType.ctRead).GetCountOf(CCommand.eClass.ccDevice, CCommand.eType.ctRead))
  End Sub

  <Fact>
  Public Sub GetCommandsByTransIdCollectsEachMatchOnceInPriorityOrder()
    Dim aList As CCommandList = MakeList("A", "B")
    ' With the last argument True, only the first match in priority order is returned.
    Assert.Equal("B, A", Ids(aList.GetCommands(TransId("T"), CCommand.eType.ctRead, False)))
    Assert.Equal("B", Ids(aList.GetCommands(TransId("T"), CCommand.eType.ctRead, True)))
    ' A command between the matches in priority order once made the search loop for ever.
    aList = MakeList("A", "B", "C")
    ' The search runs on a task with a ten-second limit, so a hang fails the test instead of
    ' blocking the run.
    Dim aTask As Task(Of String) = Task.Run(Function() Ids(aList.GetCommands(TransId("T"), CCommand.eType.ctRead, False)))
    Assert.True(aTask.Wait(10000))
    Assert.Equal("B, A", aTask.Result)
    ' A sealed list is searched as it stands.
    Dim aSealed As CCommandList = aList.GetCommands(CCommand.eType.ctRead)
    Assert.Equal("B, A", Ids(aSealed.GetCommands(TransId("T"), CCommand.eType.ctRead, False)))
  End Sub

  <Fact>
  Public Sub GetCommandsSelectsByTransIdListClassAndType()
    Dim aList As CCommandList = MakeList("A", "W", "RW", "PS")
    ' RW supplies X and Y and A supplies T, with RW first at read priority 5. W is write-only and
    ' PS holds only Z.
    Assert.Equal("RW, A", Ids(aList.GetCommands(TransIds("T", "X", "Y"), CCommand.eType.ctRead, False)))
    ' RW's write priority of 9 puts it ahead of W's 2.
    Assert.Equal("RW, W", Ids(aList.GetCommands(CCommand.eClass.ccDevice, CCommand.eType.ctWrite)))
    Assert.Equal("RW, A, W", Ids(aList.GetCommands(CCommand.eClass.ccDevice, CCommand.eType.ctReadWrite)))
    Assert.Equal("RW, A", Ids(aList.GetCommands(CCommand.eType.ctRead)))
    Assert.Equal("PS", Ids(aList.GetCommands(CCommand.eClass.ccPseudo)))
    ' A is returned even though RW has the higher read priority, so the first command here is the
    ' first one stored.
    Assert.Equal("A", Ids(aList.GetFirstCommand()))
    ' A sealed list selects from its own commands.
    Assert.Equal("RW, A", Ids(aList.GetCommands(CCommand.eType.ctRead).GetCommands(CCommand.eType.ctRead)))
  End Sub

  <Fact>
  Public Sub SetValueReachesEveryCommandOfATransIdButNoConstant()
    Dim aList As CCommandList = MakeList("B", "W")
    Dim aValue As New CProcessValue(3)
    ' U is settable in both B and W, so the count is 2, and the same instance is stored.
    Assert.Equal(2, aList.SetValue(TransId("U"), aValue))
    Assert.Same(aValue, aList.GetValue(TransId("U")))
    ' K is constant in W, so nothing is set and it still reads "7".
    Assert.Equal(0, aList.SetValue(TransId("K"), aValue))
    Assert.Equal("7", aList.GetValue(TransId("K")).ToString())
    ' A key that no command carries gives CProcessValue.Empty itself.
    Assert.Same(CProcessValue.Empty, aList.GetValue(TransId("Q")))
  End Sub

  <Fact>
  Public Sub CalcMetricAddsTheCommandsCosts()
    ' A has one parameter and B and W have two each, giving 1 + 2 + 2.
    Assert.Equal(5.0, MakeList("A", "B", "W").CalcMetric())
  End Sub

  <Fact>
  Public Sub IsTypeOfAndIsMixedClassifyTheList()
    Dim aList As CCommandList = MakeList("A", "RW")
    Assert.True(aList.IsTypeOf(CCommand.eType.ctRead))
    ' A is read-only, so the list is not of the write type even though RW is.
    Assert.False(aList.IsTypeOf(CCommand.eType.ctWrite))
    Assert.False(aList.IsMixed)
    aList.Add(Cmd("PS"))
    ' PS brings in the pseudo class, so the list now mixes two classes.
    Assert.True(aList.IsMixed)
  End Sub

  <Fact>
  Public Sub ReleaseEmptiesAllButConstants()
    Dim aList As CCommandList = MakeList("W")
    aList.SetValue(TransId("U"), New CProcessValue(3))
    aList.Release()
    Assert.Same(CProcessValue.Empty, aList.GetValue(TransId("U")))
    Assert.Equal("7", aList.GetValue(TransId("K")).ToString())
  End Sub

  <Fact>
  Public Sub SatisfyTransIdOrderChecksCommandThenParameterOrder()
    Dim aList As CCommandList = MakeList("B", "C")
    ' T and U come in B's parameter order, and X comes next from C, which has the lower read
    ' priority. Swapping X and T breaks the command order, and putting U before T breaks the
    ' parameter order.
    Assert.Equal("True:", Traced(Function() aList.SatisfyTransIdOrder(TransIds("T", "U", "X"), CCommand.eType.ctRead)))
    Assert.Contains("X (command C) must be defined before T (command B)", _
      Traced(Function() aList.SatisfyTransIdOrder(TransIds("X", "T"), CCommand.eType.ctRead)))
    Assert.Contains("U is defined before T in command B", _
      Traced(Function() aList.SatisfyTransIdOrder(TransIds("U", "T"), CCommand.eType.ctRead)))
    ' An empty list fails the check.
    Assert.False(New CCommandList().SatisfyTransIdOrder(TransIds("T"), CCommand.eType.ctRead))
  End Sub

  <Fact>
  Public Sub CoversTransIdListNeedsACommandForEveryTransId()
    Dim aList As CCommandList = MakeList("B", "W")
    Assert.True(aList.CoversTransIdList(TransIds("T", "U", "K")))
    ' Q is in no command. The one-argument call writes nothing, while passing False makes the same
    ' check write its warning.
    Assert.Equal("False:", Traced(Function() aList.CoversTransIdList(TransIds("T", "Q"))))
    Assert.Contains("serverkey Q", Traced(Function() aList.CoversTransIdList(TransIds("T", "Q"), False)))
  End Sub

  <Fact>
  Public Sub CloneKeepsItsOwnValues()
    Dim aList As CCommandList = MakeList("B")
    Dim aClone As CCommandList = aList.Clone()
    Dim aValue As New CProcessValue(3)
    Assert.Equal(1, aClone.SetValue(TransId("T"), aValue))
    Assert.Same(aValue, aClone.GetValue(TransId("T")))
    ' The source parameter stays Empty because the clone's parameters are its own copies.
    Assert.Same(CProcessValue.Empty, aList.GetValue(TransId("T")))
    ' The clone maps its own commands: an add to it leaves the source alone, and a clone of a
    ' sealed list is searched by priority.
    aClone.Add(Cmd("A"))
    Assert.Equal("B", Ids(aList.GetCommands(CCommand.eType.ctRead)))
    ' B leads the clone's read list and holds the value set on the clone.
    Assert.Same(aValue, aClone.GetCommands(CCommand.eType.ctRead)(0).GetValue(0))
    Assert.Equal(New Integer() {0, 0}, aList.GetCommands(CCommand.eType.ctRead).Clone().Find(TransId("T"), CCommand.eType.ctRead, 0))
  End Sub

  <Fact>
  Public Sub DumpListsEachCommandWithItsParameters()
    Dim aList As CCommandList = MakeList("A", "W")
    aList.SetValue(TransId("U"), New CProcessValue(3))
    Dim nRows As Integer
    Dim nCols As Integer
    Dim strHeader As String = "ID" & vbTab & "ServerKey" & vbTab & "Value"
    ' Each command gives an ID row, then a header and its parameter rows, and every row ends with
    ' vbCr. A's T has no value, so its row ends in a tab. That makes 3 + 4 = 7 rows.
    Assert.Equal("A" & vbCr & strHeader & vbCr & "P0" & vbTab & "T" & vbTab & vbCr & _
      "W" & vbCr & strHeader & vbCr & "P0" & vbTab & "U" & vbTab & "3" & vbCr & "P1" & vbTab & "K" & vbTab & "7" & vbCr, _
      aList.Dump(nRows, nCols))
    Assert.Equal(7, nRows)
    Assert.Equal(3, nCols)
  End Sub

  '-----------------------------------------------------------------------
  ' The rules the jobs rest on

  <Fact>
  Public Sub PriorityOrderUsesTheDirectionsPriorityAndKeepsInsertionOrderOnTies()
    ' A and A2 tie at read priority 1, so the one added first comes first.
    Assert.Equal("B, A, A2", Ids(MakeList("A", "B", "A2").GetCommands(CCommand.eType.ctRead)))
    Assert.Equal("B, A2, A", Ids(MakeList("A2", "B", "A").GetCommands(CCommand.eType.ctRead)))
    ' W has the higher read priority, RW the higher write priority.
    Assert.Equal("RW, W", Ids(MakeList("W", "RW").GetCommands(CCommand.eType.ctWrite)))
  End Sub

  <Fact>
  Public Sub ASealedListRefusesAnAdd()
    Dim aSealed As CCommandList = MakeList("A", "B").GetCommands(CCommand.eType.ctRead)
    ' The sealed list refuses both forms of Add and keeps its contents unchanged.
    Assert.False(aSealed.Add(Cmd("C")))
    Assert.False(aSealed.Add(CCommand.eClass.ccDevice, MakeList("C")))
    Assert.Equal("B, A", Ids(aSealed))
  End Sub

  <Fact>
  Public Sub SatisfyTransIdOrderSkipsMissingIdsUnlessStrongAndLogsUnlessSilent()
    Dim aList As CCommandList = MakeList("B", "C")
    ' Q is missing. With the default arguments a warning names it, and with both extra arguments
    ' False it is skipped silently and the rest of the check still passes.
    Assert.Contains("Q not found", Traced(Function() aList.SatisfyTransIdOrder(TransIds("T", "Q", "X"), CCommand.eType.ctRead)))
    Assert.Equal("True:", Traced(Function() aList.SatisfyTransIdOrder(TransIds("T", "Q", "X"), CCommand.eType.ctRead, False, False)))
    ' With the last argument True, the order failure still returns False but writes nothing.
    Assert.Equal("False:", Traced(Function() aList.SatisfyTransIdOrder(TransIds("X", "T"), CCommand.eType.ctRead, False, True)))
    ' The warning names the last trans ID found, not the missing one before it.
    Assert.Contains("X (command C) must be defined before T (command B)", _
      Traced(Function() aList.SatisfyTransIdOrder(TransIds("X", "Q", "T"), CCommand.eType.ctRead, False, False)))
  End Sub

End Class
