Imports Xunit
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataServer

Public Class CommandStatementTests
	''' <summary>
	''' Each argument becomes a CProcessValue, whose text is its invariant-culture string, so V(1,
	''' 2) and V("1", "2") both print as "1" and "2".
	''' </summary>
	Private Shared Function V(ParamArray aObjects() As Object) As CProcessValue()
		Return Array.ConvertAll(aObjects, Function(o) New CProcessValue(o))
	End Function

	''' <summary>
	''' The shared parent has keys P1 and P2 but no values; the item expectations below show them
	''' appended after the item's own keys, each with an empty value.
	''' </summary>
	Private Shared Function Parent() As ICommandStatement
		Return New CCommandStatement(New String() {"P1", "P2"}, Nothing)
	End Function

	' "keys=values" of a statement; a value of Nothing shows as "".
	Private Shared Function Dump(ByVal s As ICommandStatement) As String
		' A Nothing entry in Values prints as an empty field, which is why parent keys show up as
		' "a,," rather than failing on ToString.
		Return String.Join(",", s.ServerKeys) & "=" & String.Join(",", Array.ConvertAll(s.Values, Function(x) If(x Is Nothing, "", x.ToString())))
	End Function

	''' <summary>
	''' Joins the Dump of every item from 0 to Count - 1 with ";", so an order or pairing change
	''' shows in one string.
	''' </summary>
	Private Shared Function Items(ByVal s As ICommandStatement) As String
		Dim a As New List(Of String)
		For i As Integer = 0 To s.Count - 1
			a.Add(Dump(s.Item(i)))
		Next
		Return String.Join(";", a)
	End Function

	<Fact>
	Public Sub PlainStatementIsItsOwnCurrentStatement()
		Dim s As ICommandStatement = New CCommandStatement(New String() {"K1", "K2"}, V("1", "2"))
		Assert.Equal("K1,K2=1,2", Dump(s))
		Assert.True(s.IsExecutable)
		Assert.Equal(0, s.Count)
		Dim f As New CCommandFlowClass()
		Assert.True(f.Create(CCommand.eType.ctRead, s))
		' A statement with no items (Count 0) is expected to serve as the flow's current statement
		' itself, with nothing to move on to.
		Assert.Same(s, f.CurrentStatement)
		Assert.False(f.MoveNextStatement())
	End Sub

	<Fact>
	Public Sub EnumeratedStatementPutsLoopKeyBeforeParent()
		' With one loop key, each of the three values makes one item under that key; with three
		' keys and three values, key i is paired with value i.
		Dim s As ICommandStatement = New CEnumeratedStatement(New String() {"L"}, V("a", "b", "c"), Parent())
		Assert.True(s.IsExecutable)
		Assert.Equal("L,P1,P2=a,,;L,P1,P2=b,,;L,P1,P2=c,,", Items(s))
		' One past the last item is expected to give Nothing rather than throw.
		Assert.Null(s.Item(3))
		s = New CEnumeratedStatement(New String() {"A", "B", "C"}, V("a", "b", "c"), Parent())
		Assert.Equal("A,P1,P2=a,,;B,P1,P2=b,,;C,P1,P2=c,,", Items(s))
	End Sub

	<Fact>
	Public Sub MultiEnumeratedStatementSplitsValuesPerKeySet()
		' Six values over two keys split in order into three items: (1,2), (3,4), (5,6).
		Dim s As ICommandStatement = New CMultiEnumeratedStatement(New String() {"X", "Y"}, V(1, 2, 3, 4, 5, 6), Parent())
		Assert.Equal(3, s.Count)
		Assert.Equal("X,Y,P1,P2=1,2,,;X,Y,P1,P2=3,4,,;X,Y,P1,P2=5,6,,", Items(s))
		Dim aFirst As ICommandStatement = s.Item(0)
		' Fetching a later item must not change an item fetched earlier.
		s.Item(2)
		Assert.Equal("X,Y,P1,P2=1,2,,", Dump(aFirst))
	End Sub

	<Fact>
	Public Sub InvalidStatementsAndTypeAreRefused()
		' The tests expect refusal here: ten values do not divide among three keys (10 mod 3 = 1),
		' and two keys fit neither one key nor three values.
		Dim aMulti As New CMultiEnumeratedStatement(New String() {"X", "Y", "Z"}, V(1, 2, 3, 4, 5, 6, 7, 8, 9, 10), Parent())
		Dim aEnum As New CEnumeratedStatement(New String() {"A", "B"}, V(1, 2, 3), Parent())
		For Each s As ICommandStatement In New ICommandStatement() {aMulti, aEnum}
			Assert.False(s.IsExecutable)
			Assert.False(New CCommandFlowClass().Create(CCommand.eType.ctRead, s))
		Next
		' Type 0 is refused even with a valid parent statement.
		Assert.False(New CCommandFlowClass().Create(CType(0, CCommand.eType), Parent()))
	End Sub

	<Fact>
	Public Sub FlowClassWalksItemsToTheEnd()
		Dim s As New CMultiEnumeratedStatement(New String() {"X", "Y"}, V(1, 2, 3, 4, 5, 6), Parent())
		Dim f As New CCommandFlowClass()
		Assert.True(f.Create(CCommand.eType.ctRead, s))
		Assert.True(f.IsRead)
		Dim aSeen As New List(Of String)
		' The current statement is read before the first move, so the loop collects the first X
		' value of every item: 1, 3, 5.
		Do
			aSeen.Add(f.CurrentStatement.Values(0).ToString())
		Loop While f.MoveNextStatement()
		Assert.Equal("1,3,5", String.Join(",", aSeen))
		Assert.False(f.MoveNextStatement())
		' Create again starts the new statement's items from the first.
		Assert.True(f.Create(CCommand.eType.ctRead, New CEnumeratedStatement(New String() {"L"}, V("a", "b"), Parent())))
		Assert.Equal("a", f.CurrentStatement.Values(0).ToString())
		Dim w As New CCommandFlowClass()
		Assert.True(w.Create(CCommand.eType.ctWrite, s))
		Assert.False(w.IsRead)
	End Sub
End Class
