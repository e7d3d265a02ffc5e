' Picks random neighbouring areas for AI moves, counts or sums hostile and friendly neighbours of
' an area, and builds hex-level supply distance matrices for the AI's operational HQ and for enemy
' supply sources. The random pickers work in two passes: the first counts the candidates that pass
' every filter, a 1-based random index is drawn, and the second pass returns the candidate at that
' index, or 0 when nothing qualifies. SetRandomAreaNeighbour_new fills a preset table that
' GetRandomAreaNeighbourFromPreSet_new later draws from, so the setter must run first. Each supply
' matrix is copied from game.EditObj.TempValue(0) and TempCameFrom(0) right after the
' MakeMovePrediction2 call that filled them, and hexes no call reaches keep the value 9999.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass
	
	
	
	
	
	
	
	
	
	
	
	
	''' <summary>
	''' Builds a list of each area's supply-border neighbours for the preset picker.
	''' RandomAreaNeighbourCount(i) is the last used index, so -1 means the list is empty and the
	''' entries sit at 0 to the count. tareagroup = -1 disables the area group filter.
	''' </summary>
	Public Sub SetRandomAreaNeighbour_new(ByVal tareagroup As Integer)
		
		' Both arrays are redimensioned here, so any earlier preset is discarded. Each area can
		' hold at most AreaCount + 1 neighbours.
		ReDim RandomAreaNeighbourCount(AreaCount)
		ReDim RandomAreaNeighbour(AreaCount, AreaCount)
		
		For i As Integer = 1 To AreaCount
			
			RandomAreaNeighbourCount(i) = -1
			' The loop runs to AreaSupplyBorderCount(i) inclusive, so that value is the last valid
			' index, not a count.
			For j As Integer = 0 To AreaSupplyBorderCount(i)
				
				Dim h As Integer
				If j = - 1 Then
					h = i
				Else
					h = AreaSupplyBorder(i, j)
				End If
				
				' An h of 0 or less marks an empty slot in AreaSupplyBorder and is skipped.
				If h > 0 AndAlso (tareagroup = -1 Or tareagroup = AreaGroup(h)) Then
					' Drops a neighbour whose centre-hex regime is asleep and not hostile to the
					' regime whose turn it is. Sleeping regimes that are hostile stay in the list.
					If (game.Data.RegimeObj(game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).Regime).Sleep And (False = game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).Regime))) = False Then
						' Drops neighbours whose resolved regime is neutral toward the regime
						' holding the origin area's centre hex.
						If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).Regime)) = False Then
							' Incrementing before storing keeps the entries contiguous from index
							' 0.
							RandomAreaNeighbourCount(i) += 1
							RandomAreaNeighbour(i, RandomAreaNeighbourCount(i)) = h
						End If
					End If
				End If
				
			Next 
			
		Next 
	End Sub
	
	''' <summary>
	''' Draws from the table built by SetRandomAreaNeighbour_new and returns 0 when the list for nr
	''' is empty or no entry passes the filters. not1 to not5 exclude specific areas. When grp is
	''' set, unreachable areas are excluded, and for non-engineer groups so are borders without a
	''' bridge.
	''' </summary>
	Function GetRandomAreaNeighbourFromPreSet_new(ByVal nr As Integer, Optional ByVal not1 As Integer = - 1, Optional ByVal not2 As Integer = - 1, Optional ByVal not3 As Integer = - 1, Optional ByVal not4 As Integer = - 1, Optional ByVal not5 As Integer = - 1, Optional ByVal grp As Integer = - 1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = - 1) As Integer
		
		If RandomAreaNeighbourCount(nr) > - 1 Then
			
			' The draw covers every stored entry, but only entries that pass the filters are
			' counted. With 4 stored entries swap is 1 to 4; if only 2 pass, a draw of 3 or 4
			' is drawn again over the 2 passing entries.
			Dim swap As Integer = Int((RandomAreaNeighbourCount(nr) + 1) * Rnd()) + 1
			
			Dim counter As Integer = 0
			
			' The first pass either returns the entry at swap or ends with counter holding the
			' number of passing entries. The redraw then falls within 1 to counter, so the next
			' pass always returns.
			Do
			For i As Integer = 0 To RandomAreaNeighbourCount(nr)
				
				
				
				
				Dim h As Integer = RandomAreaNeighbour(nr, i)
				If h > 0 Then
					
					Dim result As Integer = 1
					If not1 = h Or not2 = h Or not3 = h Or not4 = h Or not5 = h Then
						result = 0
					End If
					
					If grp > - 1 Then
						' A HisAreaDistance of 999 or more for the group counts as unreachable.
						If HisAreaDistance(grp, h) >= 999 Then
							result = 0
						End If
						' Groups without engineers are refused any border for which
						' AreaBorderNoBridge is 0.
						If CorpsEngineer(grp) = False Then
							If AreaBorderNoBridge(nr, h) = 0 Then
								result = 0
							End If
						End If
						
						' The area itself always passes when grp is set, even if it also appears
						' in not1 to not5, because this assignment overrides every earlier
						' exclusion.
						If nr = h Then result = 1
						
					End If
					
					
					
					
					If result = 1 Then
						counter += 1
						If counter = swap Then
							Return h
						End If
					End If
					
				End If
			Next 
			' Without this exit, a list in which no entry passes would loop forever.
			If counter = 0 Then Exit Do
			swap = Int(counter * Rnd()) + 1
			counter = 0
			Loop
			Return 0
			
		Else
			Return 0
		End If
		
	End Function
	
	''' <summary>
	''' Works like GetRandomAreaNeighbour but uses AreaBroadBorder for adjacency and applies no
	''' group checks. grp is accepted but never read here.
	''' </summary>
	Function GetRandomAreaNeighbour_broad(ByVal nr As Integer, Optional ByVal not1 As Integer = - 1, Optional ByVal not2 As Integer = - 1, Optional ByVal not3 As Integer = - 1, Optional ByVal not4 As Integer = - 1, Optional ByVal not5 As Integer = - 1, Optional ByVal grp As Integer = - 1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = - 1) As Integer
		
		
		Dim Counter As Integer = 0
		For i As Integer = 1 To AreaCenter.GetUpperBound(0)
			If tAreaGroup = - 1 Or tAreaGroup = AreaGroup(i) Then
				' A border value from 1 to 98 counts as adjacent. Values of 0 or 99 and above do
				' not. nr itself becomes a candidate only when allowsame is True.
				If (AreaBroadBorder(nr, i) > 0 And AreaBroadBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
					If (allowsame = False And nr = i) = False Then
						
						' Skips areas held by a sleeping regime that is not hostile to the current
						' turn's regime, the same rule the preset builder applies.
						If (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And (False = game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) = False Then
							
							If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
								
								
								Dim result As Integer = 1
								If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
									result = 0
								End If
								If result = 1 Then
									Counter += 1
								End If
								
							End If
						End If
						
					End If
				End If
			End If
		Next 
		
		' Rnd() is below 1, so swap lies between 1 and Counter. For example, with Counter = 3 and
		' Rnd() = 0.7, Int(2.1) + 1 = 3, which picks the third qualifying area. The second pass
		' must repeat the first pass's filters exactly, or that index may never be reached.
		If Counter > 0 Then
			Dim swap As Integer = Int(Counter * Rnd()) + 1
			Counter = 0
			For i As Integer = 1 To AreaCenter.GetUpperBound(0)
				If tAreaGroup = - 1 Or tAreaGroup = AreaGroup(i) Then
					If (AreaBroadBorder(nr, i) > 0 And AreaBroadBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
						If (allowsame = False And nr = i) = False Then
							
							If (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And (False = game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) = False Then
								
								If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
									
									Dim result As Integer = 1
									If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
										result = 0
									End If
									
									If result = 1 Then
										Counter += 1
										If Counter = swap Then Return i
									End If
									
								End If
							End If
						End If
					End If
				End If
			Next 
			' Reached only if the two passes count differently.
			Return 0
		Else
			Return 0
		End If
		
	End Function
	
	''' <summary>
	''' When grp is given, group reachability and bridge checks apply, and nr itself, if allowed,
	''' always passes them.
	''' </summary>
	Function GetRandomAreaNeighbour(ByVal nr As Integer, Optional ByVal not1 As Integer = - 1, Optional ByVal not2 As Integer = - 1, Optional ByVal not3 As Integer = - 1, Optional ByVal not4 As Integer = - 1, Optional ByVal not5 As Integer = - 1, Optional ByVal grp As Integer = - 1, Optional ByVal allowsame As Boolean = False, Optional ByVal tAreaGroup As Integer = - 1) As Integer
		'gets a randomly chosen AreaNeighbour; not1..5 can be added to make sure a certain area is NOT chosen
		Dim Counter As Integer = 0
		' A group in an allied or own area with no friendly supply is sent to the broad-border
		' picker with allowsame forced to True, so it can be returned its own area.
		If grp > - 1 Then
			If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, AreaOwner(nr), False) = True Then
				If FriendlySupply(nr) = 0 Then
					' can happen with fortmoveto
					Return GetRandomAreaNeighbour_broad(nr, not1, not2, not3, not4, not5, grp, True, tAreaGroup)
				End If
			End If
		End If
		
		
		For i As Integer = 1 To AreaCenter.GetUpperBound(0)
			
			If tAreaGroup = - 1 Or tAreaGroup = AreaGroup(i) Then
				If (AreaBorder(nr, i) > 0 And AreaBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
					If (allowsame = False And nr = i) = False Then
						
						If (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And (False = game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) = False Then
							
							If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
								
								
								Dim result As Integer = 1
								If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
									result = 0
								End If
								
								If grp > - 1 Then
									' The upper-bound check lets grp values beyond
									' HisAreaDistance's first dimension skip the distance filter
									' rather than fail.
									If HisAreaDistance.GetUpperBound(0) >= grp Then
										If HisAreaDistance(grp, i) >= 999 Then
											result = 0
										End If
									End If
									If CorpsEngineer(grp) = False Then
										If AreaBorderNoBridge(nr, i) = 0 Then
											result = 0
										End If
									End If
									' As in the preset picker, the area itself overrides both the
									' group filters and the not1 to not5 exclusion.
									If nr = i Then result = 1
									
								End If
																
								
								If result = 1 Then
									Counter += 1
								End If
								
							End If
						End If
						
					End If
				End If
			End If
		Next 
		
		' Same count-then-pick scheme as the broad picker. With Counter = 4, swap ranges from 1 to
		' 4, and the second pass returns the swap-th qualifying area.
		If Counter > 0 Then
			Dim swap As Integer = Int(Counter * Rnd()) + 1
			Counter = 0
			For i As Integer = 1 To AreaCenter.GetUpperBound(0)
				If tAreaGroup = - 1 Or tAreaGroup = AreaGroup(i) Then
					If (AreaBorder(nr, i) > 0 And AreaBorder(nr, i) < 99) Or (nr = i And allowsame = True) Then
						If (allowsame = False And nr = i) = False Then
							
							If (game.HandyFunctionsObj.IsASleep(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) And (False = game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime))) = False Then
								
								If game.HandyFunctionsObj.IsNeutral(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(nr).x, AreaCenter(nr).y).Regime), GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime)) = False Then
									
									Dim result As Integer = 1
									If not1 = i Or not2 = i Or not3 = i Or not4 = i Or not5 = i Then
										result = 0
									End If
									If grp > - 1 Then
										If HisAreaDistance.GetUpperBound(0) >= grp Then
											If HisAreaDistance(grp, i) >= 999 Then
												result = 0
											End If
										End If
										If CorpsEngineer(grp) = False Then
											If AreaBorderNoBridge(nr, i) = 0 Then
												result = 0
											End If
										End If
										If nr = i Then result = 1
										
									End If
									
									
									
									
									If result = 1 Then
										Counter += 1
										If Counter = swap Then Return i
									End If
									
								End If
							End If
						End If
					End If
				End If
			Next 
			Return 0
		Else
			Return 0
		End If
		
	End Function
	
	''' <summary>
	''' Counts every area with a positive AreaBorder value, including values of 99 or more that the
	''' random pickers reject.
	''' </summary>
	Function GetAreaNeighbourCount(ByVal nr As Integer) As Integer
		
		Dim Counter As Integer = 0
		
		For i As Integer = 1 To AreaCenter.GetUpperBound(0)
			If AreaBorder(nr, i) > 0 Then Counter += 1
		Next 
		Return Counter
		
	End Function
	
	''' <summary>
	''' Counts hostile neighbours, but only along borders where one side is the regime whose turn it
	''' is. Hostility between two other regimes is ignored.
	''' </summary>
	Function GetAreaEnemyNeighbourCount(ByVal nr As Integer) As Integer
		
		Dim Counter As Integer = 0
		
		For i As Integer = 1 To AreaCenter.GetUpperBound(0)
			
			' And does not short-circuit, so IsHostileNotSelf2 is called for every area, including
			' non-neighbours.
			If AreaBorder(nr, i) > 0 And AreaOwner(nr) <> AreaOwner(i) And game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(i)) Then
				
				' A hostile border between two regimes, neither of which has the current turn,
				' adds nothing to the count.
				If GetGameDataTurn() <> AreaOwner(nr) And GetGameDataTurn() <> AreaOwner(i) Then
					
					Counter = Counter
					
				Else
					
					Counter += 1
					
				End If
				
				
				
			End If
		Next 
		
		
		Return Counter
		
	End Function
	
	
	''' <summary>
	''' Returns the summed AreaFuzzyVP of hostile neighbours rather than their number, and, unlike
	''' GetAreaEnemyNeighbourCount, applies no current-turn filter.
	''' </summary>
	Function GetAreaEnemyNeighbourCountFuzzyVP(ByVal nr As Integer) As Integer
		
		Dim Counter As Integer = 0
		
		For i As Integer = 1 To AreaCenter.GetUpperBound(0)
			
			If AreaBorder(nr, i) > 0 And (AreaOwner(nr) <> AreaOwner(i) And game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(i))) Then
				
				Counter += AreaFuzzyVP(i)
				
			End If
		Next 
		
		
		Return Counter
		
	End Function
	
	
	''' <summary>
	''' Walks only the supply-border list of nr and counts neighbours whose owner resolves, through
	''' GetRegime, to exactly the current turn's regime.
	''' </summary>
	Function GetAreaFriendlyNeighbourCount(ByVal nr As Integer) As Integer
		'wenig sinn; nach IsAlly?
		Dim Counter As Integer = 0
		
		For i As Integer = 0 To AreaSupplyBorderCount(nr)
			
			If AreaBorder(nr, AreaSupplyBorder(nr, i)) > 0 And GetGameDataTurn() = GetRegime(AreaOwner(AreaSupplyBorder(nr, i))) Then
				
				Counter += 1
				
			End If
		Next 
		
		
		Return Counter
		
	End Function
	
	''' <summary>
	''' Same walk as GetAreaFriendlyNeighbourCount, but it also counts neighbours owned by allies of
	''' the current turn's regime.
	''' </summary>
	Function GetAreaFriendlyNeighbourCount2(ByVal nr As Integer) As Integer
		'wenig sinn; nach IsAlly?
		Dim Counter As Integer = 0
		
		For i As Integer = 0 To AreaSupplyBorderCount(nr)
			
			If AreaBorder(nr, AreaSupplyBorder(nr, i)) > 0 And game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn(), GetRegime(AreaOwner(AreaSupplyBorder(nr, i))), False) Then
				
				Counter += 1
				
			End If
		Next 
		
		
		Return Counter
		
	End Function
	
	''' <summary>
	''' Same selection as GetAreaFriendlyNeighbourCount, but it sums those neighbours' AreaFuzzyVP
	''' instead of counting them.
	''' </summary>
	Function GetAreaFriendlyNeighbourFuzzyVPCount(ByVal nr As Integer) As Integer
		'wenig sinn; nach IsAlly?
		Dim Counter As Integer = 0
		
		For i As Integer = 0 To AreaSupplyBorderCount(nr)
			
			If AreaBorder(nr, AreaSupplyBorder(nr, i)) > 0 And GetGameDataTurn() = GetRegime(AreaOwner(AreaSupplyBorder(nr, i))) Then
				
				Counter += AreaFuzzyVP(AreaSupplyBorder(nr, i))
				
			End If
		Next 
		
		
		Return Counter
		
	End Function
	
	''' <summary>
	''' Fills the real and prognosis supply-distance matrices, with their came-from maps, starting
	''' from the HQ of OpGroup.
	''' </summary>
	Sub MakeOpHQSupplyMatrix()
		
		ReDim SupplyMatrixOpHQPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		ReDim SupplyMatrixOpHQReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		
		ReDim SupplyMatrixOpHQPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		ReDim SupplyMatrixOpHQRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		
		' A g of -1 means OpGroup has no HQ. The matrices are then left at 9999 by the early exit
		' below.
		Dim g As Integer = GetGroupHQ(OpGroup)
		
		If g > - 1 Then
			If game.Data.UnitObj(g).IsHQ = True Then
				
				' For group types up to 5, the HQ's supply is reduced by its real HQ supply points
				' and clamped at 0. This happens on every call, so calling twice deducts twice.
				If Me.GroupType(OpGroup) <= 5 Then
					game.Data.UnitObj(g).Supply -= game.HandyFunctionsObj.GetRealHQSupplyPts(g)
					If game.Data.UnitObj(g).Supply < 0 Then game.Data.UnitObj(g).Supply = 0
				End If
			End If
		End If
		
		
		
		For i As Integer = 0 To game.Data.MapObj(0).MapWidth
			For j As Integer = 0 To game.Data.MapObj(0).MapHeight
				SupplyMatrixOpHQReal(i, j) = 9999
				SupplyMatrixOpHQPrognosis(i, j) = 9999
			Next 
		Next 
		
		If g = -1 Then Exit Sub
		
		' Results land in game.EditObj.TempValue(0), so they must be copied before the next
		' prediction overwrites them.
		game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(g).X, game.Data.UnitObj(g).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
		
		
		For i As Integer = 0 To game.Data.MapObj(0).MapWidth
			For j As Integer = 0 To game.Data.MapObj(0).MapHeight
				SupplyMatrixOpHQReal(i, j) = game.EditObj.TempValue(0).Value(i, j)
				SupplyMatrixOpHQRealCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)
			Next 
		Next 
		
		' Differs from the previous call only in two boolean arguments. Its output is stored as
		' the prognosis matrix.
		game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(g).X, game.Data.UnitObj(g).Y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
		
		For i As Integer = 0 To game.Data.MapObj(0).MapWidth
			For j As Integer = 0 To game.Data.MapObj(0).MapHeight
				SupplyMatrixOpHQPrognosis(i, j) = game.EditObj.TempValue(0).Value(i, j)
				SupplyMatrixOpHQPrognosisCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)
			Next 
		Next 
		
	End Sub
	
	
	
	''' <summary>
	''' For every regime other than the one whose turn it is, runs the same pair of predictions from
	''' each of its supply sources and keeps, per hex, the lowest value with its came-from entry.
	''' </summary>
	Sub MakeEnemySupplyMatrix()
		Dim i As Integer
		Dim j,k as integer
		Dim v2 As Integer
		Dim v As Integer
		Dim r As Integer
		
		ReDim SupplyMatrixEnemyPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		ReDim SupplyMatrixEnemyReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		
		ReDim SupplyMatrixEnemyPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		ReDim SupplyMatrixEnemyRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
		
		For i = 0 To game.Data.MapObj(0).MapWidth
			For j = 0 To game.Data.MapObj(0).MapHeight
				SupplyMatrixEnemyReal(i, j) = 9999
				SupplyMatrixEnemyPrognosis(i, j) = 9999
			Next 
		Next 
		
		For v = 0 To game.Data.RegimeCounter
			
			' Several v can resolve to the same v2. The minimum merge makes the repeated
			' predictions harmless, though they cost time.
			v2 = Me.GetRegime(v)

			if v2 <> GetGameDataTurn() then
				
				
				
				' When RuleVar(335) is positive, sources come from four blocks of four RegimeSlot
				' entries starting at that index: +0 is x, +1 is y, and +3 is the active flag. For
				' example, with RuleVar(335) = 100 and r = 2, x is slot 108, y is slot 109 and the
				' flag is slot 111.
				If game.Data.RuleVar(335) > 0 Then
					
					For r = 0 To 3
					
						if game.Data.RegimeObj(v2).RegimeSlot(game.Data.RuleVar(335) + 3 + (r * 4)) > 0 then  'leadership
					
							game.HandyFunctionsObj.MakeMovePrediction2(v2, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(v2).RegimeSlot(game.Data.RuleVar(335) + 0 + (r * 4)), game.Data.RegimeObj(v2).RegimeSlot(game.Data.RuleVar(335) + 1 + (r * 4)), 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
							
							For i = 0 To game.Data.MapObj(0).MapWidth
								For j = 0 To game.Data.MapObj(0).MapHeight
									' Taking the smaller value means each hex ends up with its
									' distance from the nearest source across all enemy regimes.
									If SupplyMatrixEnemyReal(i, j) > game.EditObj.TempValue(0).Value(i, j) Then
										SupplyMatrixEnemyReal(i, j) = game.EditObj.TempValue(0).Value(i, j)
										SupplyMatrixEnemyRealCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)
									End If
								Next 
							Next 
							
							game.HandyFunctionsObj.MakeMovePrediction2(v2, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(v2).RegimeSlot(game.Data.RuleVar(335) + 0 + (r * 4)), game.Data.RegimeObj(v2).RegimeSlot(game.Data.RuleVar(335) + 1 + (r * 4)), 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
							For i = 0 To game.Data.MapObj(0).MapWidth
								For j = 0 To game.Data.MapObj(0).MapHeight
									If SupplyMatrixEnemyPrognosis(i, j) > game.EditObj.TempValue(0).Value(i, j) Then
										SupplyMatrixEnemyPrognosis(i, j) = game.EditObj.TempValue(0).Value(i, j)
										SupplyMatrixEnemyPrognosisCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)
									End If
								Next 
							Next 
							
							
						End If
						
					Next
					
					
					
					
				Else
					
					
					
					' Without slot sources, every area whose centre hex is a producing location of
					' that regime acts as a source.
					For k = 0 To AreaCount
						
						If Me.IsAreaSupplySource(k, v) = True Then
							
							game.HandyFunctionsObj.MakeMovePrediction2(v2, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(k).x, AreaCenter(k).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
							For i = 0 To game.Data.MapObj(0).MapWidth
								For j = 0 To game.Data.MapObj(0).MapHeight
									If SupplyMatrixEnemyReal(i, j) > game.EditObj.TempValue(0).Value(i, j) Then
										SupplyMatrixEnemyReal(i, j) = game.EditObj.TempValue(0).Value(i, j)
										SupplyMatrixEnemyRealCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)
									End If
								Next 
							Next 
							
							game.HandyFunctionsObj.MakeMovePrediction2(v2, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), AreaCenter(k).x, AreaCenter(k).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0)
							For i = 0 To game.Data.MapObj(0).MapWidth
								For j = 0 To game.Data.MapObj(0).MapHeight
									If SupplyMatrixEnemyPrognosis(i, j) > game.EditObj.TempValue(0).Value(i, j) Then
										SupplyMatrixEnemyPrognosis(i, j) = game.EditObj.TempValue(0).Value(i, j)
										SupplyMatrixEnemyPrognosisCameFrom(i, j) = game.EditObj.TempCameFrom(0).Value(i, j)
									End If
								Next 
							Next 
							
						End If
					Next 
				End If
			End If
			
		Next 
		
		
		
	End Sub
	
	''' <summary>
	''' Returns True when the area's centre hex resolves to the same regime as regnr and holds a
	''' location whose type has MaxProd above 0. A Location of -1 means the hex has none.
	''' </summary>
	Function IsAreaSupplySource(ByVal i As Integer, ByVal regnr As Integer) As Boolean
		Dim a As Integer = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Location
		
		If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetRegime(regnr) And a > - 1 Then
			If game.Data.LocTypeObj(game.Data.LocObj(a).Type).MaxProd > 0 Then
				Return True
			Else
				Return False
			End If
		Else
			Return False
		End If
	End Function
	
	''' <summary>
	''' Scores the active RegimeSlot hexes of the current turn's regime, using the same slot layout
	''' as MakeEnemySupplyMatrix. It returns 0 when RuleVar(335) is not positive.
	''' </summary>
	Function GetScoreForReconquestOfImportance() As Integer
		
		Dim r As Integer = 0
		
		
		If game.Data.RuleVar(335) > 0 Then ' leadership
			For q As Integer = 0 To 3
				
				If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + (q * 4)) > 0 Then ' leadership
					
					Dim pr As Integer = game.Data.MapObj(0).HexObj(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + (q * 4)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + (q * 4))).Regime
					' pr is the hex's current regime, while pro is what TempCounterOwner records
					' for the same hex. The score compares the two.
					Dim pro As Integer = TempCounterOwner(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + (q * 4)), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + (q * 4)))
					
					' Adds 2000 per slot hex that is held by a non-ally now but is allied or own
					' in TempCounterOwner. For example, two active slots, one regained and one
					' lost, net to 0.
					If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(pr), GetGameDataTurn(), False) = False Then
						If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(pro), GetGameDataTurn(), False) = True Then
							'recapture leading ground
							r += 2000
						End If
					End If
					
					' The reverse case subtracts 2000, so the result is always a multiple of 2000
					' between -8000 and 8000.
					If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(pr), GetGameDataTurn(), False) = True Then
						If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(pro), GetGameDataTurn(), False) = False Then
							'losing leading ground
							r -= 2000
						End If
					End If
					
				End If
			Next 
		End If
		
		
		
		
		
		Return r
		
	End Function
End Class
