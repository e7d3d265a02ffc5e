' Holds gameplay helpers that act on the shared game object. They turn damage recorded along a
' supply path into per-regime supply and power point losses, compare units by power points, and
' convert numbers to Roman numerals and month names. They also export map screenshots and zip
' archives. DoDestroyTransporters and DoDestroyRandom remove troops from an HQ one item at a time
' and call SetAntiSupplyKills for each item removed. SetAntiSupplyKills reads
' game.EditObj.TempCameFrom, so that table must already lead from the target hex back to the
' origin hex. doscreenshot changes camera, zoom, selection and fog settings on game and EditObj,
' and puts them back on its normal and handled-error exits.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports WindowsApplication1.DrawMod
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core


Partial Public Class HandyFunctionsclass

    ''' <summary>
    ''' Traces the path backwards from (x2,y2,map2) to (x1,y1,map1) and sums the damage recorded on
    ''' its hexes. It then charges hostile regimes for losses in proportion to their share of that
    ''' damage. When suppts &gt; 0, suppts points are shared out as supply kills; otherwise qty
    ''' items of type sftypenr are shared out as power point kills. Only regimes other than the
    ''' current turn's, whose RegimeRel from the current regime is 0, take part.
    ''' </summary>
    Public Sub SetAntiSupplyKills(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal suppts As Integer, ByVal sftypenr As Integer, ByVal qty As Integer)

        Dim totalamount As Integer
        Dim percentage As Single
        Dim x, y, map As Integer
        ' Per-regime arrays indexed 0..RegimeCounter: amount holds summed DammagePerRegime along
        ' the path, hexnr counts path hexes that will later receive a share, and killedtransp
        ' holds the kills assigned to each regime.
        Dim amount() As Integer = New Integer(game.Data.RegimeCounter) {}
        Dim hexnr() As Integer = New Integer(game.Data.RegimeCounter) {}
        Dim killedtransp() As Integer = New Integer(game.Data.RegimeCounter) {}
        ' One scratch matrix per map marks the path hexes. A cell above 0 means the hex was on the
        ' path with infrastructure damage, and the distribution loops below visit only those
        ' cells.
        Dim dummy() As MapMatrix2 = New MapMatrix2(game.Data.MapCounter) {}

        For ct As Integer = 0 To game.Data.MapCounter
            dummy(ct) = New MapMatrix2(game.Data.MapObj(ct).MapWidth, game.Data.MapObj(ct).MapHeight)
        Next

        Dim allhomehexes As Integer = 0

        x = x2
        y = y2
        map = map2

        ' Stops when the origin hex is reached or when TempCameFrom has no on-map predecessor. The
        ' origin hex itself is never counted, and if the start already equals the origin, the loop
        ' ends after one pass with nothing summed.
        Do Until allhomehexes <> 0

            If Not (x = x1 And y = y1 And map = map1) Then

                totalamount += game.Data.MapObj(map).HexObj(x, y).DammageToInfra

                For rct As Integer = 0 To game.Data.RegimeCounter

                    If rct <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(rct) = 0 Then

                        amount(rct) += game.Data.MapObj(map).HexObj(x, y).DammagePerRegime(rct)
                        ' A hex adds to hexnr only on its first visit (its dummy cell is still 0)
                        ' and only if it has infrastructure damage. This matches the dummy > 0
                        ' test used when kills are handed out, so the last-hex check there lines
                        ' up with this count.
                        If game.Data.MapObj(map).HexObj(x, y).DammagePerRegime(rct) > 0 And dummy(map).Value(x, y) = 0 And game.Data.MapObj(map).HexObj(x, y).DammageToInfra > 0 Then
                            hexnr(rct) += 1
                        End If

                    End If

                Next

                dummy(map).Value(x, y) += game.Data.MapObj(map).HexObj(x, y).DammageToInfra

                ' Steps to the predecessor recorded in the path table; a coordinate with onmap
                ' False ends the recorded chain.
                Dim TempXY As Coordinate = game.EditObj.TempCameFrom(map).Value(x, y)
                If TempXY.onmap Then
                    x = TempXY.x
                    y = TempXY.y
                    map = TempXY.map
                Else
                    allhomehexes = 1
                End If

            End If

            If x1 = x And y1 = y And map1 = map Then allhomehexes = 1

        Loop

        'now we know the different amounts in each regime and the total amount
        'So work out which are the percentages and kill supplies/powerpoints
        'only every map/reg if value[x,y]>0

        Dim assigned As Integer

        ' First split: each eligible regime gets a share of suppts (or of qty) equal to
        ' amount/totalamount. assigned keeps the running total so that no regime pushes the sum
        ' past the amount being shared.
        For rct As Integer = 0 To game.Data.RegimeCounter

            If rct <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(rct) = 0 Then

                If totalamount > 0 Then
                    percentage = amount(rct) / totalamount
                Else
                    percentage = 0
                End If

                If suppts > 0 Then

                    ' Assigning the Single to an Integer rounds to nearest (ties to even), so the
                    ' random bump only fires when that rounding went down. With percentage 0.25
                    ' and suppts 10, 2.5 becomes 2 and Rnd adds one more about half the time; a
                    ' product such as 3.6 becomes 4 and gets no bump.
                    x = percentage * suppts
                    If Rnd() < (percentage * suppts) - x Then x += 1

                    If x + assigned > suppts Then

                        x = suppts - assigned
                    End If

                    killedtransp(rct) += x
                    assigned += x

                Else

                    ' With suppts 0 or below, the same proportional split and rounding apply to
                    ' qty items instead.
                    x = percentage * qty
                    If Rnd() < (percentage * qty) - x Then x += 1

                    If x + assigned > qty Then

                        x = qty - assigned

                    End If

                    killedtransp(rct) += x
                    assigned += x

                End If

            End If

        Next

        'Ok. now we know how much we should kill in each regime; divide it equally.

        x = 0
        y = 0

        ' Finds the eligible regime with the largest summed damage. biggesthex stays -1 when no
        ' regime has amount above 0, and ties keep the lower regime number because only a strictly
        ' larger amount replaces the current best.
        Dim biggesthex As Integer = -1
        Dim biggesthex2 As Integer = 0
        For rct As Integer = 0 To game.Data.RegimeCounter
            If rct <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(rct) = 0 Then
                If amount(rct) > biggesthex2 Then
                    biggesthex = rct
                    biggesthex2 = amount(rct)
                End If
            End If
        Next

        ' Whatever rounding left unassigned goes to that regime, so the shares add up to suppts
        ' (or qty) whenever some regime had damage. When suppts > 0 but no regime qualifies,
        ' control drops to the qty branch, whose own biggesthex test then skips it.
        If suppts > 0 And biggesthex > -1 Then

            'kill some guys in this hex
            If assigned < suppts Then
                killedtransp(biggesthex) += suppts - assigned
            End If

        Else

            'kill some guys in this hex
            If assigned < qty And biggesthex > -1 Then
                killedtransp(biggesthex) += qty - assigned
            End If

        End If

        Dim q1 As Integer = 0
        Dim q2 As Integer
        Dim killeddone As Integer

        ' Second split: each regime's killedtransp is spread over the marked hexes in map, x, y
        ' scan order, each hex taking DammagePerRegime/amount of it. The supply block runs when
        ' suppts > 0, and the power point block runs whenever qty > 0, each with its own
        ' killeddone and q2 counters.
        For rct As Integer = 0 To game.Data.RegimeCounter

            If rct <> game.Data.Turn And game.Data.RegimeObj(game.Data.Turn).RegimeRel(rct) = 0 Then
                If totalamount > 0 Then
                    percentage = amount(rct) / totalamount
                Else
                    percentage = 0
                End If
                If percentage > 0 Then
                    killeddone = 0
                    q2 = 0
                    If suppts > 0 Then
                        If amount(rct) > 0 Then

                            For map = 0 To game.Data.MapCounter

                                For x = 0 To game.Data.MapObj(map).MapWidth

                                    For y = 0 To game.Data.MapObj(map).MapHeight

                                        If dummy(map).Value(x, y) > 0 Then

                                            If game.Data.MapObj(map).HexObj(x, y).DammagePerRegime(rct) > 0 Then
                                                percentage = game.Data.MapObj(map).HexObj(x, y).DammagePerRegime(rct) / amount(rct)
                                            Else
                                                percentage = 0
                                            End If

                                            If percentage > 0 Then

                                                q2 += 1
                                                ' Int truncates, and the random bump makes the
                                                ' expected kill count match the exact share: a share
                                                ' of 2.3 gives 2, or 3 with a chance of about 0.3.
                                                q1 = Int(percentage * killedtransp(rct))
                                                If Rnd() < (percentage * killedtransp(rct)) - q1 Then q1 += 1

                                                ' q2 counts hexes that have a share; at the hexnr-th
                                                ' such hex the remainder is forced, so kills lost to
                                                ' rounding still land somewhere.
                                                If q2 = hexnr(rct) Then
                                                    'last hex, be sure to finish the job.
                                                    q1 = killedtransp(rct) - killeddone
                                                End If

                                                ' Once killeddone has reached killedtransp, later
                                                ' hexes in the scan receive nothing.
                                                If killeddone >= killedtransp(rct) Then
                                                    q1 = 0
                                                End If

                                                If q1 > 0 Then

                                                    ' A supply kill is recorded three times: on the
                                                    ' victim regime's total, on the hex under the victim
                                                    ' regime, and on the hex as a loss for the regime
                                                    ' whose turn it is.
                                                    game.Data.RegimeObj(rct).SASSupplyKilled += q1
                                                    game.Data.MapObj(map).HexObj(x, y).SupplyKilled(rct) += q1
                                                    game.Data.MapObj(map).HexObj(x, y).SupplyLost(game.Data.Turn) += q1

                                                    killeddone += q1
                                                End If

                                            End If

                                        End If

                                    Next

                                Next

                            Next

                        End If

                    End If

                    If qty > 0 Then

                        If amount(rct) > 0 Then

                            killeddone = 0
                            q2 = 0

                            For map = 0 To game.Data.MapCounter

                                For x = 0 To game.Data.MapObj(map).MapWidth

                                    For y = 0 To game.Data.MapObj(map).MapHeight

                                        If dummy(map).Value(x, y) > 0 Then

                                            If game.Data.MapObj(map).HexObj(x, y).DammagePerRegime(rct) > 0 Then
                                                percentage = game.Data.MapObj(map).HexObj(x, y).DammagePerRegime(rct) / amount(rct)
                                            Else
                                                percentage = 0
                                            End If

                                            If percentage > 0 Then

                                                q2 += 1
                                                q1 = Int(percentage * killedtransp(rct))
                                                If Rnd() < (percentage * killedtransp(rct)) - q1 Then q1 += 1

                                                If q2 = hexnr(rct) Then
                                                    'last hex, be sure to finish the job.
                                                    q1 = killedtransp(rct) - killeddone
                                                End If

                                                If killeddone >= killedtransp(rct) Then
                                                    q1 = 0
                                                End If

                                                If q1 > 0 Then

                                                    game.Data.RegimeObj(rct).SASKilled(sftypenr) += q1
                                                    ' Hex tallies are in power points (PowerPts of type
                                                    ' sftypenr per killed item), while the regime tally
                                                    ' SASKilled counts items per type.
                                                    game.Data.MapObj(map).HexObj(x, y).PowerPointsKilled(rct) += game.Data.SFTypeObj(sftypenr).PowerPts * q1
                                                    game.Data.MapObj(map).HexObj(x, y).PowerPointsLost(game.Data.Turn) += game.Data.SFTypeObj(sftypenr).PowerPts * q1
                                                    killeddone += q1
                                                End If

                                            End If

                                        End If

                                    Next

                                Next

                            Next

                        End If

                    End If

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Sums Qty times PowerPts over the unit's subformations whose type has ReinforcementType rtyp.
    ''' A unit with SFCount -1 yields 0 because the loop runs no times.
    ''' </summary>
    Public Function GetPowerInReinforcementPoints(ByVal unr As Integer, ByVal rtyp As Integer) As Integer

        Dim v, s, sfnr As Integer

        v = 0
        For sct As Integer = 0 To game.Data.UnitObj(unr).SFCount

            sfnr = game.Data.UnitObj(unr).SFList(sct)
            s = game.Data.SFObj(sfnr).Type

            If game.Data.SFTypeObj(s).ReinforcementType = rtyp Then
                v += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(s).PowerPts
            End If

        Next

        GetPowerInReinforcementPoints = v

    End Function

    ''' <summary>
    ''' Measures how far two units' compositions differ in power points, grouped by reinforcement
    ''' type and people. A group in both units adds the absolute difference, and a group in only one
    ''' unit adds its full weight. Example: unit 1 with 30 points in group A, and unit 2 with 20 in
    ''' A and 15 in B, gives 10 + 15 = 25.
    ''' </summary>
    Public Function PowerPointsDifferent(ByVal unr1 As Integer, ByVal unr2 As Integer) As Integer

        Dim unr1list As New SimpleList
        Dim unr2list As New SimpleList
        Dim sctxp, nr, sfnr, scount As Integer

        For sct As Integer = 0 To game.Data.UnitObj(unr1).SFCount


            sfnr = game.Data.UnitObj(unr1).SFList(sct)
            scount = game.Data.SFObj(sfnr).Type
            ' The key packs the pair into one number, ReinforcementType + 10000 * People, which
            ' stays distinct per pair only while ReinforcementType is below 10000. Subformations
            ' with the same key accumulate into one Weight.
            nr = unr1list.FindNr(game.Data.SFTypeObj(scount).ReinforcementType + 10000 * game.Data.SFObj(sfnr).People, -1, -1, -1, -1, -1)
            If nr > -1 Then
                unr1list.Weight(nr) += game.Data.SFTypeObj(scount).PowerPts * game.Data.SFObj(sfnr).Qty
            Else
                unr1list.Add(game.Data.SFTypeObj(scount).ReinforcementType + 10000 * game.Data.SFObj(sfnr).People, game.Data.SFTypeObj(scount).PowerPts * game.Data.SFObj(sfnr).Qty, 0, 0, 0, 0, 0, True)
            End If
        Next

        For sct As Integer = 0 To game.Data.UnitObj(unr2).SFCount

            sfnr = game.Data.UnitObj(unr2).SFList(sct)
            scount = game.Data.SFObj(sfnr).Type
            nr = unr2list.FindNr(game.Data.SFTypeObj(scount).ReinforcementType + 10000 * game.Data.SFObj(sfnr).People, -1, -1, -1, -1, -1)
            If nr > -1 Then
                unr2list.Weight(nr) += game.Data.SFTypeObj(scount).PowerPts * game.Data.SFObj(sfnr).Qty
            Else
                unr2list.Add(game.Data.SFTypeObj(scount).ReinforcementType + 10000 * game.Data.SFObj(sfnr).People, game.Data.SFTypeObj(scount).PowerPts * game.Data.SFObj(sfnr).Qty, 0, 0, 0, 0, 0, True)
            End If
        Next

        ' Each unit 1 group is matched against unit 2 and replaced in place by the absolute
        ' difference, so unr1list no longer holds raw weights after this loop.
        For sct As Integer = 0 To unr1list.Counter
            nr = unr2list.FindNr(unr1list.Id(sct), -1, -1, -1, -1, -1)
            If nr = -1 Then
            Else
                unr1list.Weight(sct) -= unr2list.Weight(nr)
            End If
            unr1list.Weight(sct) = Math.Abs(unr1list.Weight(sct))
            If unr1list.Weight(sct) > 0 Then
                sctxp += unr1list.Weight(sct)
            End If
        Next

        ' Groups that unit 2 has and unit 1 lacks were not seen in the first pass, so their whole
        ' weight is added here.
        For sct As Integer = 0 To unr2list.Counter
            nr = unr1list.FindNr(unr2list.Id(sct), -1, -1, -1, -1, -1)
            If nr = -1 Then
                sctxp += unr2list.Weight(sct)
            End If
        Next

        Return sctxp

    End Function

    ''' <summary>
    ''' Counts occupied slots among SubParts(0) to SubParts(9), where -1 marks an empty slot.
    ''' </summary>
    Public Function GetHistoricalsSubUnitCount(ByVal hisnr As Integer) As Integer

        GetHistoricalsSubUnitCount = 0
        For subct As Integer = 0 To 9
            If game.Data.HistoricalUnitObj(hisnr).SubParts(subct) > -1 Then GetHistoricalsSubUnitCount += 1
        Next

    End Function

    Public Function GetRomanNumerical(ByVal nr As Integer) As String
        Return deka2r(nr)
    End Function

    ''' <summary>
    ''' Greedy conversion: for each value from 1000 down to 1, it appends the numeral as many times
    ''' as the value fits, then keeps the remainder. For 1994, M leaves 994, CM leaves 94, XC leaves
    ''' 4 and IV leaves 0, giving MCMXCIV. Values of 0 or below return Nothing, and thousands are
    ''' written as repeated M's with no upper limit.
    ''' </summary>
    Public Function deka2r(ByVal nr As Integer) As String
        Dim cnt, length As Short
        Dim returnvalue As String

        Dim deka() As Integer, dekanr As Integer
        Dim roem() As String, roemcnt As Short
        Dim q As Integer

        roem = New String(12) {}
        roem(0) = "M"
        roem(1) = "CM"
        roem(2) = "D"
        roem(3) = "CD"
        roem(4) = "C"
        roem(5) = "XC"
        roem(6) = "L"
        roem(7) = "XL"
        roem(8) = "X"
        roem(9) = "IX"
        roem(10) = "V"
        roem(11) = "IV"
        roem(12) = "I"

        deka = New Integer(12) {}
        deka(0) = 1000
        deka(1) = 900
        deka(2) = 500
        deka(3) = 400
        deka(4) = 100
        deka(5) = 90
        deka(6) = 50
        deka(7) = 40
        deka(8) = 10
        deka(9) = 9
        deka(10) = 5
        deka(11) = 4
        deka(12) = 1

        dekanr = 0
        q = 0
        roemcnt = 0
        cnt = 0
        dekanr = nr
        ' The remainder after deka(12) = 1 is always 0, so roemcnt never runs past the last index.
        Do While dekanr > 0
            q = dekanr \ deka(roemcnt)
            For length = 1 To q
                returnvalue = returnvalue & roem(roemcnt)

            Next length
            dekanr = dekanr - (q * deka(roemcnt))
            roemcnt += 1
        Loop
        Return returnvalue
    End Function

    ''' <summary>
    ''' Scores each on-map, non-predefined top-level HQ (HQ = -1) of the regime by how many HQs
    ''' report directly to it, scaled by its historical unit Type. It returns the Id of the last
    ''' entry after sorting, or -1 if the regime has no such HQ.
    ''' </summary>
    Public Function Disabled_GetHighCommand(ByVal regnr As Integer) As Integer

        Dim hqct, maxhq As Integer

        maxhq = -1
        hqct = 0

        Dim hqlist As New SimpleList

        For ct As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ct).Regime = regnr And game.Data.UnitObj(ct).PreDef = -1 And game.Data.UnitObj(ct).X > -1 Then
                If game.Data.UnitObj(ct).IsHQ And game.Data.UnitObj(ct).HQ = -1 Then
                    hqct = 0
                    For ct2 As Integer = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(ct2).Regime = regnr And game.Data.UnitObj(ct2).PreDef = -1 And game.Data.UnitObj(ct2).X > -1 Then
                            If game.Data.UnitObj(ct2).IsHQ And game.Data.UnitObj(ct2).HQ = ct Then
                                hqct += 1
                            End If
                        End If
                    Next

                    If game.Data.UnitObj(ct).Historical > -1 Then
                        ' Types 5 to 8 multiply the count by 100, 200, 600 and 2400, while other
                        ' types keep the raw count. A type 8 HQ with one child scores 2400, above
                        ' a type 7 HQ with three (1800); a count of 0 stays 0 whatever the type.
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(ct).Historical).Type = 5 Then hqct = hqct * 100
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(ct).Historical).Type = 6 Then hqct = hqct * 200
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(ct).Historical).Type = 7 Then hqct = hqct * 600
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(ct).Historical).Type = 8 Then hqct = hqct * 2400
                    End If

                    hqlist.Add(ct, hqct, 0, 0, 0, 0, 0, True)

                End If
            End If
        Next

        If hqlist.Counter = -1 Then Return -1

        hqlist.Sort()

        Return hqlist.Id(hqlist.Counter)

    End Function

    ''' <summary>
    ''' Follows HQ links upward, starting from the unit's own HQ, and returns True at the first link
    ''' equal to hqnr; the unit itself is not compared. It returns False on reaching a unit with HQ
    ''' = -1, except that hqnr = -1 returns True at that point. It relies on the chain ending at
    ''' such a unit.
    ''' </summary>
    Public Function HasUnitHQSomewhereUp(ByVal unr As Integer, ByVal hqnr As Integer) As Boolean

        Dim checkct As Integer = unr
        Dim foundtop As Integer = 0

        Do Until foundtop = 1

            If game.Data.UnitObj(checkct).HQ = hqnr Then Return True
            If game.Data.UnitObj(checkct).HQ = -1 Then
                foundtop = 1
            Else
                checkct = game.Data.UnitObj(checkct).HQ
            End If

        Loop

        Return False

    End Function

    ''' <summary>
    ''' Destroys transport-capable items of the given theater in the HQ one at a time, each with a
    ''' chance of cappts divided by LandStart (theater 0) or NavyStart (any other theater). It stops
    ''' once the killed Cap reaches cappts and returns the number of items destroyed. Example:
    ''' cappts 20 and LandStart 100 give each land item a 0.2 chance.
    ''' </summary>
    Public Function DoDestroyTransporters(ByVal hq As Integer, ByVal theater As Integer, ByVal cappts As Integer, _
                                     ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, _
                                     ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer

        Dim ubount, killedcapacity, thissfnr, thissftype, ct, cct As Integer

        ubount = 0
        killedcapacity = 0

        For sct As Integer = game.Data.UnitObj(hq).SFCount To 0 Step -1

            thissfnr = game.Data.UnitObj(hq).SFList(sct)
            thissftype = game.Data.SFObj(thissfnr).Type

            ' The For limit is read once when the loop starts, so items removed by RemoveTroops
            ' inside it do not shorten this pass.
            For ct = 1 To game.Data.SFObj(thissfnr).Qty

                If game.Data.SFTypeObj(thissftype).Theater = theater Then

                    If game.Data.SFTypeObj(thissftype).Cap > 0 Then

                        cct = cappts

                        Dim px As Single
                        If theater = 0 Then
                            px = cct / game.Data.UnitObj(hq).LandStart
                        Else
                            px = cct / game.Data.UnitObj(hq).NavyStart
                        End If

                        If Rnd() < px Then

                            ubount += 1

                            killedcapacity += game.Data.SFTypeObj(thissftype).Cap
                            RemoveTroops(hq, thissftype, game.Data.SFObj(thissfnr).People, 1, game.Data.SFObj(thissfnr).MoveType)
                            ' Each destroyed item is charged to hostile regimes along the x2..x1
                            ' path as one item of its type; suppts is 0, so the power point branch
                            ' is used.
                            SetAntiSupplyKills(x1, y1, map1, x2, y2, map2, 0, thissftype, 1)

                        End If

                    End If

                End If

                ' Checked after every item, hit or not, so the scan stops as soon as the quota is
                ' met; both loops need this check to exit.
                If killedcapacity >= cappts Then Exit For

            Next

            If killedcapacity >= cappts Then Exit For

        Next

        DoDestroyTransporters = ubount

    End Function

    ''' <summary>
    ''' Gives every item in the HQ, of any theater or capacity, a percentage/100 chance of
    ''' destruction (25 means 0.25). Each hit is removed and charged along the path as in
    ''' DoDestroyTransporters; there is no quota, and the count destroyed is returned.
    ''' </summary>
    Public Function DoDestroyRandom(ByVal hq As Integer, ByVal theater As Integer, ByVal percentage As Integer, _
                                     ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, _
                                     ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer

        Dim ubount, killedcapacity, thissfnr, thissftype, ct As Integer

        ubount = 0
        killedcapacity = 0

        For sct As Integer = game.Data.UnitObj(hq).SFCount To 0 Step -1

            thissfnr = game.Data.UnitObj(hq).SFList(sct)
            thissftype = game.Data.SFObj(thissfnr).Type

            For ct = 1 To game.Data.SFObj(thissfnr).Qty

                Dim px As Single
                px = percentage / 100

                If Rnd() < px Then

                    ubount += 1
                    killedcapacity += game.Data.SFTypeObj(thissftype).Cap
                    RemoveTroops(hq, thissftype, game.Data.SFObj(thissfnr).People, 1, game.Data.SFObj(thissfnr).MoveType)
                    SetAntiSupplyKills(x1, y1, map1, x2, y2, map2, 0, thissftype, 1)

                End If

            Next

        Next

        DoDestroyRandom = ubount

    End Function

    ''' <summary>
    ''' Maps 1 to 12 to English month names; any other number returns Nothing.
    ''' </summary>
    Public Function GetMonth(ByVal nr As Integer) As String

        If nr = 1 Then
            Return "January"
        End If

        If nr = 2 Then
            Return "February"
        End If

        If nr = 3 Then
            Return "March"
        End If

        If nr = 4 Then
            Return "April"
        End If

        If nr = 5 Then
            Return "May"
        End If

        If nr = 6 Then
            Return "June"
        End If

        If nr = 7 Then
            Return "July"
        End If

        If nr = 8 Then
            Return "August"
        End If

        If nr = 9 Then
            Return "September"
        End If

        If nr = 10 Then
            Return "October"
        End If

        If nr = 11 Then
            Return "November"
        End If

        If nr = 12 Then
            Return "December"
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Renders all of map number map into a 24-bit JPEG in the screenshots folder under AppPath,
    ''' named from the scenario name, map, turn, round and extension. It temporarily overrides zoom,
    ''' selected map, camera corner, selection and the fog preference, and every exit path that
    ''' returns normally must restore each of them.
    ''' </summary>
    Public Sub doscreenshot(ByVal extension As String, ByVal map As Integer)

        ' Reset before the size check, so even a skipped screenshot leaves an empty coordinate
        ' list.
        game.EditObj.TempCoordList = New CoordList

        ' Maps whose width plus height exceeds 400 are skipped unless RuleVar(878) is at least 1.
        If game.Data.MapWidth + game.Data.MapHeight > 400 And game.Data.RuleVar(878) < 1 Then
            Exit Sub
        End If

        Dim fl As System.IO.FileStream
        Dim g As Graphics
        Dim imgheight, imgwidth As Integer

        Dim prevzoom, prevmapselected, discspace As Integer

        prevzoom = game.EditObj.Zoom
        game.EditObj.Zoom = -1
        prevmapselected = game.EditObj.MapSelected
        game.EditObj.MapSelected = map

        ' Checks the drive given by AppPath up to and including its colon. Only a positive result
        ' below 50 aborts, so a result of 0 or less lets the export go ahead.
        discspace = CheckDiskSpace(Left(game.AppPath, InStr(game.AppPath, ":")))

        If discspace > 0 And discspace < 50 Then
            MsgBox("Not enough space left to write to disk.")
            game.EditObj.Zoom = prevzoom
            game.EditObj.MapSelected = prevmapselected
            Exit Sub
        End If

        ' RuleVar(850) picks zoom -1, 0 or 1, with per-hex sizes that roughly double at each step
        ' plus a margin. A 50 by 40 map at setting 0 gives 50*27+40 = 1390 by 40*24+32 = 992
        ' pixels. Any other value leaves the size at 0 and the zoom at -1.
        If game.Data.RuleVar(850) = 0 Then
            game.EditObj.Zoom = -1
            imgwidth = game.Data.MapObj(map).MapWidth * 27 + 40
            imgheight = game.Data.MapObj(map).MapHeight * 24 + 32
        ElseIf game.Data.RuleVar(850) = 1 Then
            game.EditObj.Zoom = 0
            imgwidth = game.Data.MapObj(map).MapWidth * 53 + 80
            imgheight = game.Data.MapObj(map).MapHeight * 48 + 64
        ElseIf game.Data.RuleVar(850) = 2 Then
            game.EditObj.Zoom = 1
            imgwidth = game.Data.MapObj(map).MapWidth * 106 + 160
            imgheight = game.Data.MapObj(map).MapHeight * 96 + 128
        End If

        Dim exportselection As SubPartClass

        Try
            ' The map view is built before the file is created, so a failure here leaves nothing
            ' on disk. Only zoom and map selection have changed so far, and those are put back.
            exportselection = New MapPartClass(imgwidth, imgheight, game, True, -2)
        Catch
            game.EditObj.Zoom = prevzoom
            game.EditObj.MapSelected = prevmapselected
            Exit Sub
        End Try

        ' Create the file.
        fl = New FileStream(game.AppPath & "screenshots/" & game.Data.Name & "_map" & Str(map) & "_turn" & Trim(Str(game.Data.Turn)) & "_round" & Trim(Str(game.Data.Round)) & "_" & extension & ".jpg", FileMode.Create)

        Dim workx, worky As Integer
        workx = game.CornerX
        worky = game.CornerY
        Dim prevselx As Integer = game.SelectX
        Dim prevsely As Integer = game.SelectY
        Dim showfog As Boolean = game.EditObj.PrefShowFOW
        ' Draws from the map origin with no selection marker and no fog of war; the previous
        ' values were saved just above so they can be restored.
        game.CornerX = 0
        game.CornerY = 0
        game.SelectX = -1
        game.SelectY = -1
        game.EditObj.PrefShowFOW = False

        Dim bm As Bitmap 'Declare a new Bitmap Object.

        Try
            bm = New Bitmap(imgwidth, imgheight, PixelFormat.Format24bppRgb)
            bm.SetResolution(DPIx, DPIy)
        Catch
            fl.Close()
            game.EditObj.Zoom = prevzoom
            game.EditObj.PrefShowFOW = showfog
            game.CornerX = workx
            game.CornerY = worky
            game.SelectX = prevselx
            game.SelectY = prevsely
            game.EditObj.MapSelected = prevmapselected
            Exit Sub
        End Try

        g = Graphics.FromImage(bm)

        g.SmoothingMode = SmoothingMode.AntiAlias

        ' The image returned by exportselection.Paint() is drawn onto the bitmap at 0,0 by
        ' DrawSimple.
        DrawSimple(g, exportselection.Paint(), 0, 0)

        Try
            ' Finally closes the file stream even if encoding fails.
            bm.Save(fl, System.Drawing.Imaging.ImageFormat.Jpeg)
        Finally
            fl.Close()
        End Try

        If IsNothing(g) = False Then
            g.Dispose()
            g = Nothing
        End If

        g = Nothing
        bm.Dispose()
        bm = Nothing

        game.EditObj.Zoom = prevzoom
        game.EditObj.PrefShowFOW = showfog
        game.CornerX = workx
        game.CornerY = worky
        game.SelectX = prevselx
        game.SelectY = prevsely
        exportselection = Nothing
        game.EditObj.MapSelected = prevmapselected

    End Sub

    ''' <summary>
    ''' Replaces FileToZip with a password-protected zip holding its former contents. It copies the
    ''' file to temp.txt in the same folder, reads the copy into memory and computes its CRC, then
    ''' recreates FileToZip as the zip stream and writes a single entry. The entry is named with the
    ''' temporary path, not the original file name.
    ''' </summary>
    Public Sub ZipFile(ByVal FileToZip As String)

        Dim zipStream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream
        Dim Buffer() As Byte
        Dim Crc32 As New ICSharpCode.SharpZipLib.Checksum.Crc32()
        System.GC.Collect()
        Dim Entry As ZipEntry
        Dim fileInputStream As FileStream

        'copy file to temp
        Dim folderpath As String = System.IO.Path.GetDirectoryName(FileToZip)
        Dim tempname As String = folderpath & "/" & "temp.txt"

        If System.IO.File.Exists(tempname) Then
            System.IO.File.Delete(tempname)
        End If

        System.IO.File.Copy(FileToZip, tempname)
        System.Windows.Forms.Application.DoEvents()

        'end temp

        fileInputStream = File.OpenRead(tempname)
        ' A buffer of exactly Length bytes; an empty file gives an empty array.
        ReDim Buffer(fileInputStream.Length - 1)
        fileInputStream.Read(Buffer, 0, Buffer.Length)

        Entry = New ZipEntry(tempname)

        Entry.DateTime = DateTime.Now
        Entry.Size = fileInputStream.Length
        fileInputStream.Close()

        Crc32.Reset()
        Crc32.Update(Buffer)
        Entry.Crc = Crc32.Value
        System.Windows.Forms.Application.DoEvents()

        Dim count As Integer = 0

        ' Makes up to 9 attempts, 500 ms apart, to recreate FileToZip. count = 99 marks success
        ' and ends the loop, so any value below 99 afterwards means every attempt failed.
        Do Until count >= 9
            Try
                zipStream = New ZipOutputStream(System.IO.File.Create(FileToZip))
                count = 99
            Catch
                count += 1
                System.Threading.Thread.Sleep(500)
            End Try
        Loop

        ' On failure FileToZip was never recreated, so it still holds the unzipped data; only the
        ' temporary copy is removed.
        If count < 99 Then
            Entry = Nothing
            Buffer = Nothing
            fileInputStream.Close()
            fileInputStream = Nothing
            File.Delete(tempname)
            MsgBox("Sorry. Was not able to create output stream. This results in file not being zipped properly. Your file is still usable but really big now. This issue might have to do with mediacenter or antivirus software.", MsgBoxStyle.OkOnly, "Advanced Tactics : Gold Edition")
            Exit Sub
        End If

        ' Compression level 6 on SharpZipLib's 0 to 9 scale, set before the entry is added.
        zipStream.SetLevel(6)
        zipStream.Password = "<zip-password>"
        zipStream.PutNextEntry(Entry)

        zipStream.Write(Buffer, 0, Buffer.Length)
        zipStream.Finish()
        zipStream.Close()
        zipStream = Nothing
        Entry = Nothing
        Buffer = Nothing
        fileInputStream.Close()
        fileInputStream = Nothing

        'remove temp
        File.Delete(tempname)
        'end remove
    End Sub

    ''' <summary>
    ''' Zips the whole of backupFolderPath into FileName with SharpZipLib's FastZip, recursing into
    ''' subfolders and keeping empty directories.
    ''' </summary>
    Public Sub ZipFileExport2(ByVal FileName As String, ByVal slist() As String, ByVal backupFolderPath As String)

        Dim events As FastZipEvents = New FastZipEvents()

        Dim fastZip As FastZip = New FastZip(events)
        fastZip.CreateEmptyDirectories = True
        fastZip.CreateZip(FileName, backupFolderPath, True, "")

        Dim z As Integer

    End Sub

    Private Sub ProcessFileMethod(ByVal sender As Object, ByVal args As ScanEventArgs)

    End Sub

End Class
