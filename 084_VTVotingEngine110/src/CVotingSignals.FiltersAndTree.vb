' Holds two pieces of the voting engine. The first maps per-record long/short flags from one data
' series onto another, merges filter ranges, and orders and serialises filters. The second,
' CVotingTree, is a tree of strategy blocks that Load builds from an ini file and Save writes
' back, one section per block keyed by its UniqueID. The tree can also be searched, flattened into
' ID-sorted lists, cloned, compared and ranked. Public tree methods route failures through the
' shared native-exception filter and log the error, which leaves the default return value in
' place.
Option Strict Off
Option Explicit On

Imports VT_Base2000 = ZenveLor
Imports VT_Graphs2000 = VTGraphs110
Imports VT_Strategy2000 = VTVotingEngine110
Imports VT_DataStore2000 = VTDataStoreAPI110
Imports System.IO

Partial Public Class CVotingSignals
	Inherits VT_Base2000.CVotingSignalsBase

	Partial Friend Structure TypeFilter
		Implements IComparable

		Friend Shared Sub Convert(ByVal oDPFrom As VT_Base2000.COTDPBase, _
		  ByVal oDPTo As VT_Base2000.COTDPBase, _
		  ByVal nNumRec As Integer, _
		  ByVal abLongs() As Boolean, _
		  ByVal abShorts() As Boolean, _
		  ByRef abLongDst() As Boolean, _
		  ByRef abShortDst() As Boolean, _
		  ByVal bPreventCheating As Boolean, _
		  ByVal bNextBar As Boolean)

			' Both outputs are sized to the destination series before the empty-input exit, so a
			' caller with zero source records still gets all-False arrays of the destination
			' length.
			ReDim abLongDst(oDPTo.NumRec - 1)
			ReDim abShortDst(oDPTo.NumRec - 1)
			If nNumRec = 0 Then Exit Sub

			Dim bSameData As Boolean
			' The series count as the same data only when periodicity, compression and symbol all
			' match, with the symbol compared case-insensitively.
			bSameData = Not (oDPFrom.Periodicity <> oDPTo.Periodicity OrElse _
			  oDPFrom.Compression <> oDPTo.Compression OrElse _
			  String.Compare(oDPFrom.Symbol, oDPTo.Symbol, True) <> 0)

			Dim bToLarger As Boolean
			bToLarger = oDPTo.Periodicity > oDPFrom.Periodicity OrElse _
			  (oDPTo.Periodicity = oDPFrom.Periodicity AndAlso oDPTo.Compression > oDPFrom.Compression)

			Dim dFrom As Date
			Dim dTo As Date
			Dim nRec As Integer
			Dim nEnd As Integer
			Dim nLast As Integer = -1
			Dim nDst As Integer
			Dim nStart As Integer
			Dim nIdx As Integer

			If bPreventCheating Then
				' Each source record fills the span from its own mapped bar to the next record's
				' mapped bar. With bNextBar the start moves one bar later unless it mapped to bar
				' 0. If the final pair has no mapped end, the span runs to the last destination
				' bar.
				For nRec = 0 To nNumRec - 2
					nStart = VelnoMex.CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, nRec, bSameData, True)
					If bNextBar AndAlso nStart > 0 Then nStart = nStart + 1
					nEnd = VelnoMex.CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, nRec + 1, bSameData, True)
					If nEnd < 0 AndAlso nRec = nNumRec - 2 Then nEnd = oDPTo.NumRec - 1
					If nStart >= 0 AndAlso nEnd >= 0 Then
						For nIdx = nStart To nEnd
							abLongDst(nIdx) = abLongs(nRec)
							abShortDst(nIdx) = abShorts(nRec)
						Next
					End If
				Next
			Else
				' Without bPreventCheating, a record writes from just after the previous mapped
				' bar up to its own mapped bar. For example, if records 0, 1 and 2 map to 3, 5 and
				' 7, then record 0 only sets nLast=3, record 1 fills 4..5 and record 2 fills 6..7.
				' With bNextBar, record 1 maps to 6 and fills 4..6.
				For nRec = 0 To nNumRec - 1
					nDst = VelnoMex.CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, nRec, bSameData, True)
					If nDst >= 0 Then
						If nLast >= 0 Then
							If bNextBar Then nDst = nDst + 1
							' When the target is coarser, a source record writes only if its date
							' equals the source trade date just before the destination bar's next
							' trade date. Other records inside that destination bar are skipped,
							' and nLast is not advanced for them.
							If bToLarger AndAlso nDst < oDPTo.NumRec Then
								dTo = oDPTo.TradePeriodPC.NextTradeDate(oDPTo.Date(nDst))
								dFrom = oDPFrom.TradePeriodPC.PrevTradeDate(dTo)
								If VelnoMex.modUtility.CompareDates(dFrom, oDPFrom.Date(nRec)) <> 0 Then Continue For
							End If
							' The upper bound is capped because the +1 for bNextBar can point one
							' past the last destination bar.
							For nIdx = nLast + 1 To Math.Min(nDst, oDPTo.NumRec - 1)
								abLongDst(nIdx) = abLongs(nRec)
								abShortDst(nIdx) = abShorts(nRec)
							Next
						End If
						nLast = nDst
					End If
				Next
				' For different series, bars after the last mapped one take the final source
				' record's flags.
				If Not bSameData Then
					For nIdx = nLast + 1 To oDPTo.NumRec - 1
						abLongDst(nIdx) = abLongs(nNumRec - 1)
						abShortDst(nIdx) = abShorts(nNumRec - 1)
					Next
				End If
			End If
		End Sub

		''' <summary>
		''' nStartRec and nEndRec are inclusive, so 2..4 copies 3 records. The arrays are resized to
		''' the source's length first, so positions outside the range keep their old flags or are
		''' new False entries. A source with no records empties this filter whatever range was asked
		''' for.
		''' </summary>
		Public Sub Merge(ByVal tSourceFilter As CVotingSignals.TypeFilter, _
		  ByVal nStartRec As Integer, _
		  ByVal nEndRec As Integer, _
		  ByVal bOverwriteEntireSection As Boolean)

			Dim nCount As Integer = nEndRec - nStartRec + 1
			If nCount <= 0 Then Exit Sub

			If tSourceFilter.nNumRec = 0 Then
				ReDim Preserve abLongs(-1)
				ReDim Preserve abShorts(-1)
				nNumRec = 0
				Exit Sub
			End If

			If tSourceFilter.nNumRec <> nNumRec Then
				ReDim Preserve abLongs(tSourceFilter.nNumRec - 1)
				ReDim Preserve abShorts(tSourceFilter.nNumRec - 1)
			End If

			Array.Copy(tSourceFilter.abLongs, nStartRec, abLongs, nStartRec, nCount)
			Array.Copy(tSourceFilter.abShorts, nStartRec, abShorts, nStartRec, nCount)
			nNumRec = tSourceFilter.nNumRec
		End Sub

		''' <summary>
		''' Orders by name, then short name, then record count, then record by record with the long
		''' flag before the short flag. Within each record False sorts before True, and the first
		''' difference decides the result.
		''' </summary>
		Public Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
			If oObj Is Nothing Then Return 1
			If Not TypeOf oObj Is CVotingSignals.TypeFilter Then Throw New ArgumentException("Invalid object type (!=TypeFilter).", oObj.ToString)
			Dim nIdx As Integer
			Dim nCmp As Integer
			Dim tFilter As CVotingSignals.TypeFilter
			tFilter = CType(oObj, CVotingSignals.TypeFilter)

			nCmp = String.Compare(sName, tFilter.sName)
			If nCmp Then Return nCmp
			nCmp = String.Compare(sShortName, tFilter.sShortName)
			If nCmp Then Return nCmp
			nCmp = nNumRec.CompareTo(tFilter.nNumRec)
			If nCmp Then Return nCmp

			For nIdx = 0 To nNumRec - 1
				nCmp = abLongs(nIdx).CompareTo(tFilter.abLongs(nIdx))
				If nCmp Then Return nCmp
				nCmp = abShorts(nIdx).CompareTo(tFilter.abShorts(nIdx))
				If nCmp Then Return nCmp
			Next

			Return 0
		End Function

		''' <summary>
		''' The layout is name, short name, an Int32 count, then one long/short Boolean pair per
		''' record. FromBinary reads back this same order.
		''' </summary>
		Public Sub ToBinary(ByVal oBin As BinaryWriter)
			VT_DataStore2000.CResultsMgr.StringToBinary(sName, oBin)
			VT_DataStore2000.CResultsMgr.StringToBinary(sShortName, oBin)
			oBin.Write(nNumRec)
			Dim nIdx As Integer
			For nIdx = 0 To nNumRec - 1
				oBin.Write(abLongs(nIdx))
				oBin.Write(abShorts(nIdx))
			Next
		End Sub

		''' <summary>
		''' Every stored pair is read even when its record is dropped, which keeps the stream
		''' aligned. Only records for which ConvertDPRecord returns a non-negative index are kept,
		''' and they are packed to the front in their original order.
		''' </summary>
		Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal adOriginalDates() As Date, ByVal adActualDates() As Date)
			sName = VT_DataStore2000.CResultsMgr.StringFromBinary(oBin)
			sShortName = VT_DataStore2000.CResultsMgr.StringFromBinary(oBin)
			nNumRec = oBin.ReadInt32
			ReDim abLongs(nNumRec - 1)
			ReDim abShorts(nNumRec - 1)

			Dim bLong As Boolean
			Dim bShort As Boolean
			Dim nIdx As Integer
			Dim nDst As Integer = 0
			Dim nRec As Integer

			For nIdx = 0 To nNumRec - 1
				nRec = CVotingSignals.TypeSignals.ConvertDPRecord(nIdx, adOriginalDates, adActualDates)
				bLong = oBin.ReadBoolean
				bShort = oBin.ReadBoolean
				If nRec >= 0 Then
					abLongs(nDst) = bLong
					abShorts(nDst) = bShort
					nDst = nDst + 1
				End If
			Next

			' The arrays shrink to the kept count, so a filter loaded against fewer actual dates
			' ends up shorter than it was written.
			If nNumRec <> nDst Then
				ReDim Preserve abLongs(nDst - 1)
				ReDim Preserve abShorts(nDst - 1)
				nNumRec = nDst
			End If
		End Sub
	End Structure

End Class

Partial Public Class CVotingTree
	Implements IComparable

	''' <summary>
	''' Child nodes in link order. The position here matches the Link_n keys in the ini section.
	''' </summary>
	Public maoTree() As CVotingTree
	Public mdSettingsDate As Date
	Public msSetup As String
	Public msTemplate As String
	''' <summary>
	''' Strategy block for this node. Without a block the node is skipped by saving, listing,
	''' searching and cloning.
	''' </summary>
	Public moBlock As VT_Base2000.CStrategyBlockBase

	''' <summary>
	''' Same as the four-argument overload with no database passed to the ini reader.
	''' </summary>
	Public Sub Load(ByVal sPath As String, ByVal sIniTable As String, ByVal sPassWord As String)
		Dim sStack As String = String.Empty
		Try
			Load(sPath, sIniTable, sPassWord, Nothing)
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Sub

	Public Sub Load(ByVal sPath As String, ByVal sIniTable As String, ByVal sPassWord As String, ByVal oDB As dao.Database)
		Dim sStack As String = String.Empty
		Try
			Dim sSection As String
			Dim oFile As New VelnoMex.CIni(sPath, sIniTable, sPassWord, oDB)
			Try

			' The version check runs before any values are read, because it may rewrite
			' General/Setup.
			CheckVersion(sPath, oFile)

			' An empty Start/Section leaves this node without a block or children.
			sSection = Trim(oFile.LoadData("Start", "Section", ""))
			If Len(sSection) > 0 Then LoadTree(oFile, Me, sSection)

			' A file with no stored settings date gets the current time.
			mdSettingsDate = oFile.LoadData("General", "SettingsDate", Now)
			msSetup = oFile.LoadData("General", "Setup", "")
			msTemplate = oFile.LoadData("General", "Template", "")

			Finally
				oFile.Dispose()
			End Try
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Sub

	Public Sub Save(ByVal sPath As String, ByVal sIniTable As String)
		Dim sStack As String = String.Empty
		Try
			Dim oFile As New VelnoMex.CIni(sPath, sIniTable)
			Try

			' An empty Start/Section marks a tree with no root block, which Load treats as an
			' empty tree.
			If moBlock Is Nothing Then
				oFile.SaveData("Start", "Section", "")
			Else
				oFile.SaveData("Start", "Section", moBlock.UniqueID)
				SaveTree(oFile, Me)
			End If

			' The stored settings date is always the time of saving, not mdSettingsDate.
			oFile.SaveData("General", "SettingsDate", Now)
			oFile.SaveData("General", "Setup", msSetup)
			oFile.SaveData("General", "Template", msTemplate)
			Finally
				oFile.Dispose()
			End Try
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Sub

	''' <summary>
	''' The lookup is case-insensitive and walks depth-first, stopping at the first match.
	''' </summary>
	Public Function Exists(ByVal sUniqueID As String) As Boolean
		Dim sStack As String = String.Empty
		Try
			Return ExistsTree(sUniqueID, Me)
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Function

	''' <summary>
	''' Sums, over every distinct block ID in the tree, the node's child count minus one for nodes
	''' that have children. For example, a root with 3 children, one of which has 2 children, gives
	''' (3-1)+(2-1)=3.
	''' </summary>
	Public Function DetermineRank() As Integer
		Dim sStack As String = String.Empty
		Try
			Dim oList As SortedList
			Dim nCnt As Integer
			Dim i As Integer
			Dim oTree As CVotingTree
			oList = GetTreeCollection()
			For i = 0 To oList.Count - 1
				oTree = oList.GetByIndex(i)
				If oTree.maoTree.GetLength(0) > 0 Then nCnt = nCnt + (oTree.maoTree.GetLength(0) - 1)
			Next
			Return nCnt
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Function

	Public Function GetTreeCollection() As SortedList
		Dim sStack As String = String.Empty
		Try
			Dim aoTree As New SortedList
			BuildSortedList(Me, aoTree)
			Return aoTree
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Function

	''' <summary>
	''' Pre-order walk keyed by UniqueID. SortedList.Add throws when two nodes share an ID, and a
	''' node without a block hides its whole subtree.
	''' </summary>
	Private Sub BuildSortedList(ByVal oExistingTree As CVotingTree, ByVal oSortedList As SortedList)
		If (Not oExistingTree.moBlock Is Nothing) Then
			oSortedList.Add(oExistingTree.moBlock.UniqueID, oExistingTree)
			For i As Integer = 0 To oExistingTree.maoTree.Length - 1
				BuildSortedList(oExistingTree.maoTree(i), oSortedList)
			Next
		End If
	End Sub

	''' <summary>
	''' Returns the blocks themselves keyed and ordered by UniqueID, taken from the same walk that
	''' GetTreeCollection uses.
	''' </summary>
	Public Function GetStrategies() As SortedList
		Dim sStack As String = String.Empty
		Try
			Dim oTree As CVotingTree
			Dim oTreeList As SortedList
			Dim oStrategyList As New SortedList
			oTreeList = New SortedList
			BuildSortedList(Me, oTreeList)
			For Each oTree In oTreeList.Values
				If (Not oTree.moBlock Is Nothing) Then oStrategyList.Add(oTree.moBlock.UniqueID, oTree.moBlock)
			Next
			Return oStrategyList
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Function

	''' <summary>
	''' Answers False straight away when this tree has no children or the two roots differ in child
	''' count. Otherwise it delegates to the recursive check.
	''' </summary>
	Public Function IsCircularReference(ByVal oTree As CVotingTree) As Boolean
		Dim sStack As String = String.Empty
		Try
			If maoTree.Length = 0 Then Return False
			If oTree.maoTree.Length <> maoTree.Length Then Return False
			Return Me.IsCircularReference(oTree, Me, False)
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Function

	''' <summary>
	''' Two nodes match when they have the same child count and block UniqueID. A leaf match sets
	''' bTreeBottom and succeeds. Children are compared pairwise in order, any mismatch returns
	''' False, and a match of the last child pair ends the check as a match.
	''' </summary>
	Protected Function IsCircularReference(ByVal oTree As CVotingTree, _
		ByVal oCurrentTree As CVotingTree, _
		ByRef bTreeBottom As Boolean) As Boolean

		Dim nIdx As Integer
		Dim bHaveMatch As Boolean = True
		Dim bResult As Boolean
		If oTree.maoTree.Length = oCurrentTree.maoTree.Length And _
			oTree.moBlock.UniqueID = oCurrentTree.moBlock.UniqueID Then
			If oCurrentTree.maoTree.Length = 0 Then
				bTreeBottom = True
				Return True
			Else
				bResult = True
			End If
		Else
			Return False
		End If

		For nIdx = 0 To oTree.maoTree.Length - 1
			If IsCircularReference(oTree.maoTree(nIdx), oCurrentTree.maoTree(nIdx), bTreeBottom) Then
				If nIdx < oTree.maoTree.Length - 1 Then bResult = bResult And bHaveMatch : Continue For
				If bTreeBottom Then Return True
				Return bResult And bHaveMatch
			Else
				Return False
			End If
		Next
	End Function

	Private Sub LoadTree(ByVal oIni As VelnoMex.CIni, _
	  ByVal oTree As CVotingTree, _
	  ByVal sSection As String)

		Dim nNumConnections As Integer
		Dim i As Integer
		Dim sNextSection As String
		Dim sProgID As String = Nothing

		Try
			' A section without a ProgID yields a node with no block and leaves maoTree untouched.
			sProgID = Trim(oIni.LoadData(sSection, "ProgID", ""))
			If Len(sProgID) = 0 Then Exit Sub
			sProgID = CVotingEngineLib.ProgIDFixup(sProgID, "VTVotingEngine110")

			oTree.moBlock = CVotingEngineLib.CreateStrategyBlock(sProgID)
			' The section name becomes the block's UniqueID, which is what SaveTree later uses as
			' the section name again.
			oTree.moBlock.UniqueID = sSection
			nNumConnections = oIni.LoadData(sSection, "NumConnections", 0)
			' A count of 0 gives an empty array rather than Nothing, so later loops over
			' maoTree.Length run zero times.
			ReDim oTree.maoTree(nNumConnections - 1)

			If nNumConnections <= 0 Then Exit Sub

			For i = 0 To oTree.maoTree.Length - 1
				' Each Link_n value names another section that describes the n-th child.
				sNextSection = oIni.LoadData(sSection, "Link_" & i.ToString, "")
				oTree.maoTree(i) = New CVotingTree
				LoadTree(oIni, oTree.maoTree(i), sNextSection)
			Next
		Catch ex As Exception
			' The ProgID being created is logged for context, and the exception is then rethrown
			' to Load's handler.
			VT_Base2000.modOTError.Log("Creating Program ID " & sProgID)
			Throw ex
		End Try
	End Sub

	Private Sub SaveTree(ByVal oIni As VelnoMex.CIni, ByVal oTree As CVotingTree)

		Dim i As Integer
		Dim sSection As String

		If oTree.moBlock Is Nothing Then Exit Sub

		sSection = oTree.moBlock.UniqueID
		' The stored ProgID is the block's full type name, which LoadTree passes through
		' ProgIDFixup on the way back in.
		oIni.SaveData(sSection, "ProgID", oTree.moBlock.GetType.ToString)
		oIni.SaveData(sSection, "NumConnections", oTree.maoTree.Length)

		For i = 0 To oTree.maoTree.Length - 1
			' The link is written before recursing, so a block reached twice is written to its
			' section twice with identical values.
			oIni.SaveData(sSection, "Link_" & i.ToString, oTree.maoTree(i).moBlock.UniqueID)

			SaveTree(oIni, oTree.maoTree(i))
		Next
	End Sub

	Private Function ExistsTree(ByVal sUniqueID As String, ByVal oTree As CVotingTree) As Boolean
		Dim i As Integer
		If oTree Is Nothing Then Exit Function
		If oTree.moBlock Is Nothing Then Exit Function
		If StrComp(oTree.moBlock.UniqueID, sUniqueID, CompareMethod.Text) = 0 Then Return True
		For i = 0 To oTree.maoTree.Length - 1
			If ExistsTree(sUniqueID, oTree.maoTree(i)) Then Return True
		Next
	End Function

	Public Function Clone() As CVotingTree
		Dim sStack As String = String.Empty
		Try
			Return CloneTree(Me)
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Function

	''' <summary>
	''' Copies the settings date, and the child array is rebuilt with empty slots left as Nothing. A
	''' node without a block produces a bare new tree, and any children it had are not cloned.
	''' </summary>
	Private Function CloneTree(ByVal oOriginal As CVotingTree) As CVotingTree
		Dim i As Integer
		Dim oClone As CVotingTree
		If (Not oOriginal.moBlock Is Nothing) Then
			oClone = New CVotingTree(oOriginal.moBlock, oOriginal.moBlock.UniqueID, oOriginal.maoTree.Length)
			oClone.mdSettingsDate = oOriginal.mdSettingsDate
			For i = 0 To oOriginal.maoTree.Length - 1
				If (Not oOriginal.maoTree(i) Is Nothing) Then
					oClone.maoTree(i) = CloneTree(oOriginal.maoTree(i))
				End If
			Next
		Else
			oClone = New CVotingTree
			oClone.mdSettingsDate = oOriginal.mdSettingsDate
		End If
		Return oClone
	End Function

	''' <summary>
	''' Upgrades files carrying the older version tag. Setup is cleared only for the three stock
	''' presets whose file name and Setup pair match case-insensitively. The newer tag is then
	''' written regardless, so the upgrade runs once per file.
	''' </summary>
	Private Sub CheckVersion(ByVal sPath As String, ByVal oIni As VelnoMex.CIni)

		Dim sVersion As String

		sVersion = Trim(oIni.LoadData("Default", "Version", ""))

		If sVersion = "2004 R1" Then
			Dim sName As String
			Dim sSetup As String

			sName = Path.GetFileNameWithoutExtension(sPath)
			sSetup = oIni.LoadData("General", "Setup", "")

			'UPGRADE
			If (String.Compare(sName, "Breakout (Stocks)", True) = 0 AndAlso _
			   String.Compare(sSetup, "Breakout", True) = 0) OrElse _
			   (String.Compare(sName, "Reversal (Stocks)", True) = 0 AndAlso _
			   String.Compare(sSetup, "Reversal", True) = 0) OrElse _
			   (String.Compare(sName, "Trending (Stocks)", True) = 0 AndAlso _
			   String.Compare(sSetup, "Trending", True) = 0) Then
				oIni.SaveData("General", "Setup", "")
			End If
			'UPGRADE
			oIni.SaveData("Default", "Version", "2010 R2")

		End If

	End Sub

	''' <summary>
	''' Orders by child count first, then by whether a block is present (a node with a block sorts
	''' after one without), then by UniqueID, then child by child recursively.
	''' </summary>
	Public Function CompareTo(ByVal oObj As Object) As Integer Implements System.IComparable.CompareTo
		Dim sStack As String = String.Empty
		Try
			If oObj Is Nothing Then CompareTo = 1 : Exit Function
			If Not TypeOf oObj Is CVotingTree Then Throw New ArgumentException("Invalid object type (!=CVotingTree).", oObj.ToString)
			Dim nInt As Integer
			Dim nCmp As Integer
			Dim oTree As CVotingTree
			oTree = CType(oObj, CVotingTree)
			nCmp = maoTree.Length.CompareTo(oTree.maoTree.Length)
			If nCmp Then Return nCmp

			If Not moBlock Is Nothing Then
				If oTree.moBlock Is Nothing Then Return 1
				nCmp = moBlock.UniqueID.CompareTo(oTree.moBlock.UniqueID)
				If nCmp Then Return nCmp
				For nInt = 0 To maoTree.Length - 1
					nCmp = maoTree(nInt).CompareTo(oTree.maoTree(nInt))
					If nCmp Then Return nCmp
				Next
			ElseIf Not oTree.moBlock Is Nothing Then
				Return -1
			End If

			Return 0
		Catch ex As Exception When VT_Base2000.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
			VT_Base2000.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
		End Try
	End Function

End Class
