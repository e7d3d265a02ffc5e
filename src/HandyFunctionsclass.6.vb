' Computes per-unit figures for the game by walking each unit's subformation list (indices 0 to
' SFCount, where -1 means the unit is empty) and combining every subformation's quantity with its
' type's attributes from the shared game.Data. Most functions either sum Qty times an attribute,
' filtered by theater or carry rules, or take an average weighted by Qty times PowerPts. Other
' routines walk HQ links, choose a land or sea retreat hex among the six neighbours, count
' reachable neighbours and read entrenchment bounds from landscape and location data. Functions
' without an As clause return Object, which Option Strict Off allows.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.math

Partial Public Class HandyFunctionsclass

#Region "Unit"


    ''' <summary>
    ''' Sums Qty times the type's ExtraRecon for landscape Lt. A subformation counts if its type's
    ''' theater matches, if its theater is 2, or if theater is -1 (meaning all). dontdoair drops
    ''' theater 2 types even when theater is -1. Example: theater 0 with 3 units at ExtraRecon 2
    ''' plus 1 theater-2 unit at 5 gives 6+5=11, or 6 with dontdoair.
    ''' </summary>
    Function GetUnitExtraRecon(ByVal unr As Int32, ByVal theater As Int32, ByVal Lt As Int32, Optional ByVal dontdoair As Boolean = False) As Int32

        Dim extrarecon As Int32
        Dim u, S, T As Int32
        Dim sf As Int32
        Dim addrecon As Int32
        'if unit has no sfs then return 0
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                T = game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater
                addrecon = 0
                ' Several conditions may set the flag; the next line can still clear it, so the
                ' air exclusion has the final say.
                If theater = T Or T = 2 Or theater = -1 Then addrecon = 1
                If T = 2 And dontdoair Then addrecon = 0
                If addrecon = 1 Then
                    extrarecon += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).ExtraRecon(Lt)
                End If
            Next u
            Return extrarecon
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The growth of one subformation is its quantity times its type's EP. It is not the
    ''' subformation's own stored EP.
    ''' </summary>
    Function GetSfEPGrowth(ByVal sfnr As Int32) As Int32

        Dim pp As Int32
        With game.Data
            With .SFObj(sfnr)
                pp += .Qty * game.Data.SFTypeObj(.Type).EP
            End With
        End With
        Return pp
    End Function

    ''' <summary>
    ''' Adds each subformation's stored EP as it stands, without multiplying by Qty, unlike
    ''' GetUnitEPGrowth.
    ''' </summary>
    Function GetUnitEP(ByVal unr As Int32) As Int32

        Dim pp As Int32
        Dim j As Int32
        Dim sf As Int32
        With game.Data
            If .UnitObj(unr).SFCount > -1 Then
                For j = 0 To .UnitObj(unr).SFCount
                    sf = .UnitObj(unr).SFList(j)
                    pp += .SFObj(sf).EP
                Next j
                Return pp
            Else
                Return 0
            End If
        End With
    End Function
    ''' <summary>
    ''' Same walk as GetUnitEP, but each subformation adds Qty times its type EP through
    ''' GetSfEPGrowth.
    ''' </summary>
    Function GetUnitEPGrowth(ByVal unr As Int32) As Int32

        Dim pp As Int32
        Dim j As Int32
        Dim sf As Int32
        With game.Data
            If .UnitObj(unr).SFCount > -1 Then
                For j = 0 To .UnitObj(unr).SFCount
                    sf = .UnitObj(unr).SFList(j)
                    pp += GetSfEPGrowth(sf)
                Next j
                Return pp
            Else
                Return 0
            End If
        End With
    End Function
    ''' <summary>
    ''' Returns the people index that carries the most PowerPts times Qty in the unit. It falls back
    ''' to the regime's People when the unit is empty or no people total is above zero. Example:
    ''' people 0 totals 20 and people 1 totals 30, so the result is 1.
    ''' </summary>
    Function GetUnitPeople(ByVal unr As Int32)

        ' Holds one slot per people index from 0 to PeopleCounter. Elements start as Nothing, and
        ' late-bound addition and comparison treat that as zero.
        Dim pp(game.Data.PeopleCounter) As Object
        Dim j As Int32
        Dim t As Int32
        Dim sf As Int32
        Dim stp As Int32
        Dim maxstp As Int32 = -1
        Dim maxamount As Int32 = 0
        With game.Data
            If .UnitObj(unr).SFCount > -1 Then
                For j = 0 To .UnitObj(unr).SFCount
                    sf = .UnitObj(unr).SFList(j)
                    stp = .SFObj(sf).Type
                    ' Subformations with type -1 add nothing to any people total.
                    If stp > -1 Then

                        pp(.SFObj(sf).People) += (.SFTypeObj(stp).PowerPts * .SFObj(sf).Qty)

                    End If

                Next j

            End If
            For t = 0 To .PeopleCounter
                ' The strict comparison keeps the lower index on a tie. It also means a total of
                ' zero never becomes the choice.
                If pp(t) > maxamount Then
                    maxstp = t
                    maxamount = pp(t)
                End If
            Next

            If maxstp > -1 Then Return maxstp
            Return .RegimeObj(.UnitObj(unr).Regime).People
        End With
    End Function
    ''' <summary>
    ''' Returns the lowest HidePts among the subformation types, not weighted by quantity. Any one
    ''' subformation can lower the unit's value.
    ''' </summary>
    Function GetUnitHide(ByVal unr As Int32)

        Dim hide As Int32 = 9999
        Dim j As Int32
        Dim sf As Int32
        Dim minh As Int32
        With game.Data
            If .UnitObj(unr).SFCount > -1 Then
                For j = 0 To .UnitObj(unr).SFCount
                    sf = .UnitObj(unr).SFList(j)
                    minh = .SFTypeObj(.SFObj(sf).Type).HidePts
                    If minh < hide Then hide = minh
                Next j
                ' 9999 is the starting sentinel; if no type goes below it, the unit reports 0.
                If hide = 9999 Then hide = 0
                Return hide
            Else
                Return 0
            End If

        End With
    End Function
    ''' <summary>
    ''' Only theater 0 subformations add ZOC: Qty times the type's ZOCPts.
    ''' </summary>
    Function GetUnitZOC(ByVal unr As Int32) As Int32

        Dim pp As Int32
        Dim u As Int32
        Dim S As Int32

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater = 0 Then
                    pp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).ZOCPts
                End If
            Next u
            Return pp
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Total Qty times Weight over every subformation. Excess weight is added even when the unit
    ''' has no subformations, which the similar functions below do not do.
    ''' </summary>
    Function GetUnitWeight(ByVal unr As Int32, Optional ByVal includeexcessweight As Boolean = False) As Int32

        Dim pp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                pp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).Weight
            Next u
        End If
        If includeexcessweight Then
            pp += GetUnitExcessWeight(unr)
        End If
        Return pp
    End Function
    ''' <summary>
    ''' Counts weight only for subformations that cannot carry on land. These are types with no
    ''' positive CarryCap or outside theater 0, and whose type also has ConsiderCarry false.
    ''' Example: 10 infantry of weight 5 with no carry cap count 50; trucks with CarryCap 50 in
    ''' theater 0 count nothing.
    ''' </summary>
    Function GetUnitWeightWithoutLandCarryCap(ByVal unr As Int32, Optional ByVal includeexcessweight As Boolean = False)

        Dim pp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFTypeObj(game.Data.SFObj(S).Type).CarryCap <= 0 Or game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater <> 0 Then
                    If Not game.Data.SFTypeObj(game.Data.SFObj(S).Type).ConsiderCarry Then
                        pp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).Weight
                    End If
                End If
            Next u
            If includeexcessweight Then
                pp += GetUnitExcessWeight(unr)
            End If
            Return pp
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Uses the same carry filter as above, then keeps only subformations whose effective move type
    ''' equals RuleVar 260, 261 or 262.
    ''' </summary>
    Function GetUnitSpecialAIWeightWithoutLandCarryCap(ByVal unr As Int32, Optional ByVal includeexcessweight As Boolean = False)

        Dim pp As Int32
        Dim u As Int32
        Dim S As Int32
        Dim mt As Int32
        Dim t As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFTypeObj(game.Data.SFObj(S).Type).CarryCap <= 0 Or game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater <> 0 Then
                    t = game.Data.SFObj(S).Type
                    ' A type with MoveType -1 is skipped entirely, even if the subformation has
                    ' its own move type set.
                    If game.Data.SFTypeObj(t).MoveType > -1 Then
                        mt = game.Data.SFTypeObj(t).MoveType
                        ' A subformation's own MoveType overrides its type's move type when it is
                        ' set (greater than -1).
                        If game.Data.SFObj(S).MoveType > -1 Then mt = game.Data.SFObj(S).MoveType
                        If mt = game.Data.RuleVar(260) Or mt = game.Data.RuleVar(261) Or mt = game.Data.RuleVar(262) Then
                            pp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).Weight
                        End If
                    End If

                End If

            Next u
            If includeexcessweight Then
                pp += GetUnitExcessWeight(unr)
            End If
            Return pp
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Theater 1 is always excluded. With includingaircraft false only theater 0 counts; with it
    ''' true every theater except 1 counts.
    ''' </summary>
    Function GetUnitNonSeaWeight(ByVal unr As Int32, ByVal includingaircraft As Boolean)

        Dim pp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater <> 1 Then
                    If includingaircraft Or (Not includingaircraft And game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater = 0) Then
                        pp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).Weight
                    End If
                End If
            Next u
            Return pp
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Sums Qty times CarryCap for subformations of the requested theater. With withexcessweight it
    ''' subtracts the load, so the result is remaining capacity and can be negative. Example: two
    ''' theater-0 trucks at CarryCap 50 give 100. Ten infantry of weight 5 with CarryCap 0 and
    ''' ConsiderCarry false then leave 50, before excess weight.
    ''' </summary>
    Function GetUnitCarryCap(ByVal unr As Int32, ByVal theater As Int32, Optional ByVal withexcessweight As Boolean = False) As Int32

        Dim cap As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater = theater Then
                    cap += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).CarryCap
                End If
            Next u
            If withexcessweight = True Then
                cap -= GetUnitExcessWeight(unr)
                For u = 0 To game.Data.UnitObj(unr).SFCount
                    S = game.Data.UnitObj(unr).SFList(u)
                    ' When asking for theater 1 capacity, every theater 0 subformation is treated
                    ' as cargo, carriers included.
                    If game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater = 0 And theater = 1 Then
                        cap -= (game.Data.SFTypeObj(game.Data.SFObj(S).Type).Weight * game.Data.SFObj(S).Qty)
                    End If
                    ' When asking for theater 0 capacity, only non-carrying land types are load.
                    ' Carriers and ConsiderCarry types are not subtracted.
                    If game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater = 0 And theater = 0 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(S).Type).CarryCap = 0 Then
                            If game.Data.SFTypeObj(game.Data.SFObj(S).Type).ConsiderCarry = False Then
                                cap -= (game.Data.SFTypeObj(game.Data.SFObj(S).Type).Weight * game.Data.SFObj(S).Qty)
                            End If
                        End If
                    End If

                Next u
            End If
            Return cap
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Picks one carrying type among subformations of the theater. Each one with positive CarryCap
    ''' is listed with the move cost of its type's MoveType on landscape type RuleVar(38). After
    ''' sorting the first entry's type is returned, or -1 if there is no carrier or no subformation.
    ''' </summary>
    Function GetUnitCarryCapType(ByVal unr As Int32, ByVal theater As Int32, Optional ByVal withexcessweight As Boolean = False) As Int32
        Dim lst As New SimpleList

        Dim cap As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater = theater Then
                    cap += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).CarryCap
                    If game.Data.SFTypeObj(game.Data.SFObj(S).Type).CarryCap > 0 Then
                        ' One entry is added per subformation, so a type may appear several times.
                        ' That does not change which type comes first.
                        lst.Add(game.Data.SFObj(S).Type, game.Data.LandscapeTypeObj(game.Data.RuleVar(38)).MoveCost(game.Data.SFTypeObj(game.Data.SFObj(S).Type).MoveType), 0, 0, 0, 0, 0, True)
                    End If
                End If
            Next u

            If lst.Counter > -1 Then
                lst.Sort()
                Return lst.Id(0)
            End If

            Return -1
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Lists every subformation type of the theater, carrying or not, keyed by the same landscape
    ''' move cost. Returns the type of the last entry after sorting, or -1 if none match.
    ''' </summary>
    Function GetUnitNonCarryCapType(ByVal unr As Int32, ByVal theater As Int32, Optional ByVal withexcessweight As Boolean = False) As Int32
        Dim lst As New SimpleList


        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                If game.Data.SFTypeObj(game.Data.SFObj(S).Type).Theater = theater Then

                    lst.Add(game.Data.SFObj(S).Type, game.Data.LandscapeTypeObj(game.Data.RuleVar(38)).MoveCost(game.Data.SFTypeObj(game.Data.SFObj(S).Type).MoveType), 0, 0, 0, 0, 0, True)

                End If
            Next u

            If lst.Counter > -1 Then
                lst.Sort()
                Return lst.Id(lst.Counter)
            End If

            Return -1
        Else
            Return -1
        End If
    End Function

#End Region


    ''' <summary>
    ''' Average readiness weighted by Qty times PowerPts, rounded down by Int. Example: 10 pp at 100
    ''' and 30 pp at 50 give (1000+1500)/40=62.5, returned as 62.
    ''' </summary>
    Function GetAverageRdn(ByVal unr As Int32) As Int32

        Dim rdn As Int32
        Dim totalpp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                rdn += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts * game.Data.SFObj(S).Rdn
                totalpp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts
            Next u
            ' With zero total power points every weighted term is also zero, so the guard turns a
            ' division by zero into a result of 0.
            If totalpp = 0 Then totalpp = 1
            Return Int(rdn / totalpp)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Morale average weighted by Qty times PowerPts, with the same zero-power guard and rounding
    ''' down.
    ''' </summary>
    Function GetAverageMor(ByVal unr As Int32) As Int32

        Dim mor As Int32
        Dim totalpp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                mor += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts * game.Data.SFObj(S).Mor
                totalpp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts
            Next u
            If totalpp = 0 Then totalpp = 1
            Return Int(mor / totalpp)
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Decides whether unr may become the HQ of forunr. Units of different regimes are allowed only
    ''' if one regime is the other's UberRegime, or if both share an UberRegime that is the regime
    ''' whose turn it is. The chain check then rejects the link if forunr already sits above unr.
    ''' </summary>
    Function CanUnitBecomeHQfor(ByVal unr As Int32, ByVal forunr As Int32) As Boolean
        Dim hqabove As Int32
        hqabove = 0
        Dim cnt As Int32 = unr
        If game.Data.UnitObj(unr).Regime <> game.Data.UnitObj(forunr).Regime Then
            If game.Data.RegimeObj(game.Data.UnitObj(forunr).Regime).UberRegime <> game.Data.UnitObj(unr).Regime Then
                If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).UberRegime <> game.Data.UnitObj(forunr).Regime Then
                    If Not (game.Data.Turn = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).UberRegime And game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).UberRegime = game.Data.RegimeObj(game.Data.UnitObj(forunr).Regime).UberRegime) Then
                        Return False
                    End If
                End If
            End If
        End If
        'check for loop of hqs
        Do While game.Data.UnitObj(cnt).HQ > -1
            If game.Data.UnitObj(cnt).HQ = forunr Then
                hqabove = 1
                Exit Do
            End If
            cnt = game.Data.UnitObj(cnt).HQ
        Loop

        If hqabove = 1 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Counts HQ links from unr up to the top. Example: unr to A to B, then -1, gives 2.
    ''' </summary>
    Function HowmanyHQsAbove(ByVal unr As Int32) As Int32
        Dim hqabove As Int32
        hqabove = 0
        Dim cnt As Int32 = unr
        Dim c As Int32 = 0
        Do While game.Data.UnitObj(cnt).HQ > -1
            cnt = game.Data.UnitObj(cnt).HQ
            c += 1
        Loop
        Return c
    End Function
    ''' <summary>
    ''' Follows HQ units (IsHQ true, PreDef -1) downward from unr and counts each link taken. Within
    ''' one scan, cnt moves to each match, so later units in the same scan can continue the chain.
    ''' The scan restarts after any match and stops after a full pass finds none, so it ends only if
    ''' the links hold no cycle.
    ''' </summary>
    Function HowmanyHQsBelow(ByVal unr As Int32) As Int32
        Dim hqbelow As Int32
        hqbelow = 0
        Dim cnt As Int32 = unr
        Dim c As Int32 = 0
rstart:
        hqbelow = 1

        For t As Int32 = 0 To game.Data.UnitCounter

            If game.Data.UnitObj(t).HQ = cnt And game.Data.UnitObj(t).IsHQ = True And game.Data.UnitObj(t).PreDef = -1 Then
                c += 1
                cnt = t
                hqbelow = 0
            End If

        Next

        If hqbelow = 0 Then
            GoTo rstart
        End If

        Return c
    End Function

    ''' <summary>
    ''' A unit may become an HQ for a location only if the location's hex belongs to the unit's
    ''' regime and the unit is an HQ. Outside round 0, it must also be that regime's turn.
    ''' </summary>
    Function CanUnitBecomeHQforLoc(ByVal unr As Int32, ByVal locnr As Int32) As Boolean
        Dim hqbelow As Int32
        hqbelow = 0
        Dim cnt As Int32 = unr


        If game.Data.MapObj(game.Data.LocObj(locnr).Map).HexObj(game.Data.LocObj(locnr).X, game.Data.LocObj(locnr).Y).Regime <> game.Data.UnitObj(unr).Regime Then
            Return False
        End If
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn And game.Data.Round > 0 Then
            Return False
        End If
        If game.Data.UnitObj(unr).IsHQ = False Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Entrenchment averaged by Qty times PowerPts from each subformation's CurrentEntrench,
    ''' rounded down.
    ''' </summary>
    Function GetAverageEntrench(ByVal unr As Int32) As Int32

        Dim ent As Int32
        Dim totalpp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                ent += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts * game.Data.SFObj(S).CurrentEntrench
                totalpp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts
            Next u
            If totalpp = 0 Then totalpp = 1
            Return Int(ent / totalpp)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Predicts the average entrenchment at the unit's planned hex (TempX, TempY on map 0). It
    ''' returns 0 if no hex is planned. Example: when staying, current 10 with minimum 20 and
    ''' EntrenchPower 5 gives 25. When moving, the value is just the minimum, 20.
    ''' </summary>
    Function GetAverageEntrenchPredict(ByVal unr As Int32, ByVal StayOnHex As Boolean) As Int32
        Dim ent As Int32
        Dim totalpp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).TempX = -1 Then Return 0

        Dim lt As Int32 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                Dim g As Int32
                g = game.Data.SFTypeObj(game.Data.SFObj(S).Type).UnitGroup
                Dim ca As Int32 = 0

                ' Only a unit staying on its hex keeps its current entrenchment; a moving unit
                ' starts from zero.
                If StayOnHex = True Then ca = game.Data.SFObj(S).CurrentEntrench
                ' The floor comes from the hex's landscape and location for the type's UnitGroup.
                Dim minent As Int32 = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, g)

                If ca < minent Then ca = minent
                ' EntrenchPower is added after the floor, so a staying unit always gains it on top
                ' of at least the minimum.
                If StayOnHex = True Then ca += game.Data.SFTypeObj(game.Data.SFObj(S).Type).EntrenchPower

                ent += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts * ca
                totalpp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts
            Next u
            If totalpp = 0 Then totalpp = 1
            Return Int(ent / totalpp)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Experience averaged by Qty times PowerPts, rounded down.
    ''' </summary>
    Function GetAverageXp(ByVal unr As Int32) As Int32

        Dim xp As Int32
        Dim totalpp As Int32
        Dim u As Int32
        Dim S As Int32
        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                xp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts * game.Data.SFObj(S).Xp
                totalpp += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(game.Data.SFObj(S).Type).PowerPts
            Next u
            If totalpp = 0 Then totalpp = 1
            Return Int(xp / totalpp)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Supply held as a percentage of total Qty times SupplyCarry, rounded down. It can exceed 100.
    ''' Example: supply 150 with capacity 200 gives 75.
    ''' </summary>
    Function GetStackPercent(ByVal unr As Int32) As Int32

        Dim maxstack As Int32
        Dim u As Int32
        Dim S As Int32
        Dim t As Int32

        If game.Data.UnitObj(unr).SFCount > -1 Then
            For u = 0 To game.Data.UnitObj(unr).SFCount
                S = game.Data.UnitObj(unr).SFList(u)
                t = game.Data.SFObj(S).Type
                maxstack += game.Data.SFObj(S).Qty * game.Data.SFTypeObj(t).SupplyCarry
            Next u
            Dim sup As Int32 = game.Data.UnitObj(unr).Supply
            If sup = 0 Then Return 0
            ' With no carry capacity the divisor becomes 1, so any supply returns supply times
            ' 100.
            If maxstack = 0 Then maxstack = 1
            Return Int(sup / maxstack * 100)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Chooses the neighbour direction (1 to 6) a land unit retreats into. It returns a coordinate
    ''' with onmap False when no friendly, unblocked neighbour exists. The arrays are indexed by
    ''' direction, so slot 0 is never used.
    ''' </summary>
    Function FindLandRetreat(ByVal unr As Int32, coord As Coordinate, ByVal neighbour As Neighbours) As Coordinate
        Dim friendlyhex(6) As Int32
        Dim hexgoodorder(6) As Int32
        Dim hexdistance(6) As Int32
        Dim blockedhex(6) As Int32
        Dim r As Int32
        Dim rsort As Int32
        Dim dobreak As Int32
        Dim lt As Int32
        Dim regime As Int32
        Dim tempcoord As Coordinate
        Dim dist As Int32
        Dim rcoord As Coordinate
        Dim retreathex As Int32
        regime = game.Data.MapObj(coord.map).HexObj(coord.x, coord.y).Regime
        rcoord = Nothing
        rcoord.onmap = False
        For r = 1 To 6

            tempcoord = HexNeighbourSameMap(coord.x, coord.y, coord.map, r)
            If tempcoord.onmap Then
                ' A neighbour is friendly if it belongs to the unit's regime or to a regime with
                ' which the unit's regime has RegimeRel 2.
                If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).Regime = game.Data.UnitObj(unr).Regime Then
                    friendlyhex(r) = 1
                ElseIf game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).Regime > -1 Then
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeRel(game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).Regime) = 2 Then
                        friendlyhex(r) = 1
                    End If
                End If


            End If
        Next
        If IsNothing(neighbour) = False Then
            For r = 1 To 6
                ' Each flagged side (data index r-1) biases the opposite direction, r+3 wrapped
                ' past 6, by -10000, so that direction wins whenever it is usable. Example: flag
                ' at r=5 marks direction 2.
                If neighbour.data(r - 1) = 1 Then
                    rsort = r + 3
                    If rsort > 6 Then rsort = rsort - 6
                    hexdistance(rsort) = -10000
                End If
            Next
        End If
        For r = 1 To 6
            tempcoord = HexNeighbourSameMap(coord.x, coord.y, coord.map, r)
            If tempcoord.onmap Then

                ' The x of the move cost preview is added on top of any bias. A cost above 999
                ' blocks the hex.
                dist = MoveApCostPreview(unr, coord.x, coord.y, coord.map, tempcoord.x, tempcoord.y, tempcoord.map, False, False, False, False, False, False, False, False, -1, 0, 0).x
                hexdistance(r) += dist

                If dist > 999 Then blockedhex(r) = 1

                ' More than 14 units on a neutral or own-regime hex also blocks it.
                If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).UnitCounter > 14 Then
                    If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).Regime = -1 Or game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).Regime = game.Data.UnitObj(unr).Regime Then
                        blockedhex(r) = 1
                    End If

                End If

            End If
        Next
        Dim bhex As Int32
        bhex = 99999
        retreathex = 0
        For r = 1 To 6
            If friendlyhex(r) > 0 And blockedhex(r) < 1 Then
                ' Strict less-than keeps the lowest direction number on equal distances.
                If bhex > hexdistance(r) Then
                    bhex = hexdistance(r)
                    retreathex = r
                End If
            End If
        Next
        If retreathex > 0 Then
            rcoord = HexNeighbourSameMap(coord.x, coord.y, coord.map, retreathex)
            Return rcoord
        Else
            Return rcoord

        End If

    End Function
    ''' <summary>
    ''' Chooses a sea neighbour to retreat into. Here blockedhex set to 1 marks a usable hex: a sea
    ''' hex with no visible enemy units. It is cleared when more than 14 units crowd a neutral or
    ''' own-regime hex.
    ''' </summary>
    Function FindSeaRetreat(ByVal unr As Int32, coord As Coordinate, ByVal neighbour As Neighbours) As Coordinate
        Dim blockedhex(6) As Int32
        Dim hexgoodorder(6) As Int32
        Dim hexdistance(6) As Int32
        Dim r As Int32
        Dim rsort As Int32
        Dim dobreak As Int32
        Dim lt As Int32
        Dim regime As Int32
        Dim tempcoord As Coordinate
        Dim dist As Int32
        Dim rcoord As Coordinate
        Dim retreathex As Int32

        regime = game.Data.MapObj(coord.map).HexObj(coord.x, coord.y).Regime
        rcoord = Nothing
        rcoord.onmap = False
        For r = 1 To 6

            tempcoord = HexNeighbourSameMap(coord.x, coord.y, coord.map, r)
            If tempcoord.onmap Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).LandscapeType).IsSea Then
                    If Not VisibleEnemyUnitsInHex(tempcoord.x, tempcoord.y, tempcoord.map, game.Data.UnitObj(unr).Regime, True, False, False) Then
                        blockedhex(r) = 1

                    End If

                    If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).UnitCounter > 14 Then
                        If game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).Regime = -1 Or game.Data.MapObj(tempcoord.map).HexObj(tempcoord.x, tempcoord.y).Regime = game.Data.UnitObj(unr).Regime Then
                            blockedhex(r) = 0
                        End If

                    End If
                End If
            End If
        Next
        ' The same opposite-direction bias as for land retreat. No move cost is added, so without
        ' a bias the lowest usable direction number is chosen.
        If IsNothing(neighbour) = False Then
            For r = 1 To 6
                If neighbour.data(r - 1) = 1 Then
                    rsort = r + 3
                    If rsort > 6 Then rsort = rsort - 6
                    hexdistance(rsort) = -10000
                End If
            Next
        End If
        Dim bhex As Int32 = 99999
        Dim retreath As Int32 = 0
        For r = 1 To 6
            If blockedhex(r) > 0 Then
                If bhex > hexdistance(r) Then
                    bhex = hexdistance(r)
                    retreath = r
                End If

            End If
        Next
        If retreath > 0 Then
            rcoord = HexNeighbourSameMap(coord.x, coord.y, coord.map, retreath)
            Return rcoord
        Else
            Return rcoord
        End If


    End Function


    ''' <summary>
    ''' Counts hexes reachable from a hex: the six neighbours plus one per hex connection. A
    ''' connection with ConnectionX -1 adds every hex of its target map. Example: a map with
    ''' MapWidth 9 and MapHeight 4 adds 10 times 5, which is 50.
    ''' </summary>
    Function HexNeighbourCount(ByVal cx As Int32, ByVal cy As Int32, ByVal cmap As Int32) As Int32

        Dim re As Int32
        re = 6
        If game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionCount > -1 Then
            For r As Int32 = 0 To game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionCount
                If game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionX(r) = -1 Then
                    re += (game.Data.MapObj(game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(r)).MapWidth + 1) * (game.Data.MapObj(game.Data.MapObj(cmap).HexObj(cx, cy).ConnectionMap(r)).MapHeight + 1)
                Else
                    re += 1
                End If
            Next
        End If
        Return re
    End Function


    ''' <summary>
    ''' The minimum entrenchment is the hex landscape's DefBonus for the unit group. A location on
    ''' the hex adds the DefBonus of its type's PictureLT landscape when that is set. Example: 10
    ''' plus 5 gives 15.
    ''' </summary>
    Function GetMinimumEntrench(ByVal x As Int32, ByVal y As Int32, ByVal map As Int32, ByVal grp As Int32) As Int32

        Dim re As Int32
        re = game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).DefBonus(grp)
        Dim l As Int32
        l = game.Data.MapObj(map).HexObj(x, y).Location
        If l > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(l).Type).PictureLT > -1 Then
                re += game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(l).Type).PictureLT).DefBonus(grp)
            End If
        End If

        Return re

    End Function
    ''' <summary>
    ''' Same sum as GetMinimumEntrench but from DefBonusMax, giving the upper bound for the group.
    ''' </summary>
    Function GetMaximumEntrench(ByVal x As Int32, ByVal y As Int32, ByVal map As Int32, ByVal grp As Int32) As Int32

        Dim re As Int32
        re = game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).DefBonusMax(grp)
        Dim l As Int32
        l = game.Data.MapObj(map).HexObj(x, y).Location
        If l > -1 Then
            If game.Data.LocTypeObj(game.Data.LocObj(l).Type).PictureLT > -1 Then
                re += game.Data.LandscapeTypeObj(game.Data.LocTypeObj(game.Data.LocObj(l).Type).PictureLT).DefBonusMax(grp)
            End If
        End If

        Return re

    End Function

End Class
