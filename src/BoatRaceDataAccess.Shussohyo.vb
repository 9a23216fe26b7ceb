' Sorts the records in pData between pStart and pEnd in place, using a top-down merge sort whose
' ordering is chosen by the numeric code pSortKbn. ShussohyoMergeSort first calls itself on the
' two halves of the range. It then merges the halves into the same index positions of the scratch
' array pTmp, using the comparison for that code, and copies the merged run back into pData. Every
' recursion level shares the one pTmp and the same pSortKbn, so the caller must pass a pTmp with
' valid indices up to pEnd. Among the 49 codes handled, most settle remaining ties on teiban
' ascending, and any exception is rethrown to the caller unchanged.
Partial Public Class BoatRaceDataAccess

#Region "出走表マージソート"

    ''' <summary>
    ''' 出走表マージソート
    ''' </summary>
    Public Sub ShussohyoMergeSort(pSortKbn As Integer, ByRef pData() As ShussoHyoStruct, ByRef pTmp() As ShussoHyoStruct, ByVal pStart As Integer, ByVal pEnd As Integer)

        Try

            ' A one-record range (pStart = pEnd) is already sorted, so returning here is what ends
            ' the recursion. An empty or inverted range, such as 0 to -1 passed for an empty
            ' array, also returns here before any element is read.
            If pStart >= pEnd Then Exit Sub

            ' Integer division rounds down, so on an odd-length range the left half gets the extra
            ' record. For example, pStart 0 and pEnd 4 give mid 2, with halves 0..2 and 3..4,
            ' while pStart 3 and pEnd 4 give mid 3, with halves 3..3 and 4..4.
            Dim mid = (pStart + pEnd) \ 2

            ' Both halves must already be sorted inside pData before the merge below reads them.
            ' Each recursive call guarantees this because it ends by copying its merged run from
            ' pTmp back into pData.
            Call ShussohyoMergeSort(pSortKbn, pData, pTmp, pStart, mid)
            ' Starting the right half at mid + 1 makes the two calls cover pStart..pEnd exactly,
            ' with no overlap and no gap.
            Call ShussohyoMergeSort(pSortKbn, pData, pTmp, mid + 1, pEnd)

            ' index1 walks the left half from pStart up to mid, and reaching mid + 1 means the
            ' left half is used up.
            Dim index1 = pStart
            ' index2 walks the right half from mid + 1 up to pEnd, and reaching pEnd + 1 means the
            ' right half is used up.
            Dim index2 = mid + 1
            ' ptr is the next slot to fill in pTmp. It starts at pStart, so the merge writes only
            ' inside this call's range and leaves pTmp entries outside it untouched.
            Dim ptr = pStart

            ' Every Case repeats the same merge loop and differs only in the test that decides
            ' whether the left record goes next. Codes 1 to 15 and 29 to 62 are handled here, and
            ' no Case Else follows. In every Case a strict comparison means that records equal on
            ' all compared fields are taken from the right half first.
            Select Case pSortKbn
                ' Code 1 orders by teiban ascending alone, with no further tie-break.
                Case 1
                    ' One record is written per pass, so the loop runs exactly pEnd - pStart + 1
                    ' times and fills every slot of the range once.
                    While ptr <= pEnd
                        ' The left record is taken when the right half is used up, or when the
                        ' left half still has records and the left key is strictly smaller. OrElse
                        ' skips the comparison once index2 is past pEnd, so pData(index2) is never
                        ' read there. AndAlso skips it once index1 reaches mid + 1, which is the
                        ' first right-half slot, not a left record. Example: left teiban 1, 4 and
                        ' right 2, 3 merge as 1, 2, 3, 4.
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso pData(index1).teiban < pData(index2).teiban) Then
                            ' Only the index of the half that supplied the record moves forward,
                            ' and the other half waits for the next comparison.
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            ' This branch is reached when the left half is used up, or when the
                            ' right record is smaller than or equal to the left one.
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ' ptr moves forward after either branch, so the loop condition alone
                        ' decides when the merge is complete.
                        ptr = ptr + 1
                    End While
                ' Code 2 orders by torokuBango ascending with no secondary key. Equal numbers come
                ' out right-half first, following the strict comparison.
                Case 2
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso pData(index1).torokuBango < pData(index2).torokuBango) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 3 orders by senshuMei ascending using the < operator alone. If the field is
                ' a String, the result follows the Option Compare setting in effect for this file,
                ' and names that compare equal get no teiban tie-break.
                Case 3
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso pData(index1).senshuMei < pData(index2).senshuMei) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 4 orders by nenrei ascending, then teiban ascending. AndAlso binds tighter
                ' than OrElse, so the test reads as "nenrei smaller, or nenrei equal and teiban
                ' smaller". Example: nenrei 30 with teiban 5 against nenrei 30 with teiban 2
                ' places teiban 2 first.
                Case 4
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).nenrei < pData(index2).nenrei OrElse pData(index1).nenrei = pData(index2).nenrei AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 5 uses the same two-key pattern as code 4, with shusshin ascending first
                ' and teiban ascending to break ties.
                Case 5
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).shusshin < pData(index2).shusshin OrElse pData(index1).shusshin = pData(index2).shusshin AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 6 orders by taijyu ascending and breaks ties on teiban ascending, so the
                ' smaller value comes first.
                Case 6
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).taijyu < pData(index2).taijyu OrElse pData(index1).taijyu = pData(index2).taijyu AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 7 mixes directions: kyubetsu ascending, then zenkokuShoritsu descending,
                ' then teiban ascending. Example: two records with equal kyubetsu and
                ' zenkokuShoritsu 6.5 against 7.0 put the 7.0 record first, whatever their teiban.
                Case 7
                    While ptr <= pEnd
                        ' Each later OrElse clause repeats the equality tests for every earlier
                        ' key. A lower-priority key is therefore consulted only when all higher
                        ' ones tie.
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kyubetsu < pData(index2).kyubetsu OrElse
                            (pData(index1).kyubetsu = pData(index2).kyubetsu AndAlso pData(index1).zenkokuShoritsu > pData(index2).zenkokuShoritsu) OrElse
                            (pData(index1).kyubetsu = pData(index2).kyubetsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 8 orders by zenkokuShoritsu, zenkoku2ritsu, tochiShoritsu and tochi2ritsu,
                ' each descending, and finally by teiban ascending. Example: equal zenkokuShoritsu
                ' with zenkoku2ritsu 45 against 40 places the 45 record first.
                Case 8
                    While ptr <= pEnd
                        ' The first four clauses use >, so larger values lead. Only the final
                        ' clause, reached when all four rates are equal, uses < on teiban.
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).zenkokuShoritsu > pData(index2).zenkokuShoritsu OrElse
                            (pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu > pData(index2).zenkoku2ritsu) OrElse
                            (pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).tochiShoritsu > pData(index2).tochiShoritsu) OrElse
                            (pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu > pData(index2).tochi2ritsu) OrElse
                            (pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 9 uses the same four rates as code 8, all descending. zenkoku2ritsu leads
                ' here, followed by zenkokuShoritsu, tochiShoritsu, tochi2ritsu and then teiban
                ' ascending.
                Case 9
                    While ptr <= pEnd
                        ' Swapping the first two keys relative to code 8 is the only difference.
                        ' The remaining clauses keep the order tochiShoritsu, tochi2ritsu, teiban.
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).zenkoku2ritsu > pData(index2).zenkoku2ritsu OrElse
                            (pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).zenkokuShoritsu > pData(index2).zenkokuShoritsu) OrElse
                            (pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).tochiShoritsu > pData(index2).tochiShoritsu) OrElse
                            (pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu > pData(index2).tochi2ritsu) OrElse
                            (pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 10 puts the tochi rates first: tochiShoritsu, tochi2ritsu, zenkokuShoritsu
                ' and zenkoku2ritsu, each descending, then teiban ascending.
                Case 10
                    While ptr <= pEnd
                        ' A zenkoku rate matters here only when both tochi rates tie. For example,
                        ' equal tochiShoritsu and tochi2ritsu with zenkokuShoritsu 5.8 against 6.1
                        ' places the 6.1 record first.
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).tochiShoritsu > pData(index2).tochiShoritsu OrElse
                            (pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu > pData(index2).tochi2ritsu) OrElse
                            (pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).zenkokuShoritsu > pData(index2).zenkokuShoritsu) OrElse
                            (pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu > pData(index2).zenkoku2ritsu) OrElse
                            (pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 11 orders by tochi2ritsu, tochiShoritsu, zenkokuShoritsu and zenkoku2ritsu,
                ' each descending, and finally teiban ascending.
                Case 11
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).tochi2ritsu > pData(index2).tochi2ritsu OrElse
                            (pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).tochiShoritsu > pData(index2).tochiShoritsu) OrElse
                            (pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).zenkokuShoritsu > pData(index2).zenkokuShoritsu) OrElse
                            (pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu > pData(index2).zenkoku2ritsu) OrElse
                            (pData(index1).tochi2ritsu = pData(index2).tochi2ritsu AndAlso pData(index1).tochiShoritsu = pData(index2).tochiShoritsu AndAlso pData(index1).zenkokuShoritsu = pData(index2).zenkokuShoritsu AndAlso pData(index1).zenkoku2ritsu = pData(index2).zenkoku2ritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 12 orders by motorbango ascending only, with no tie-break on teiban or any
                ' other field.
                Case 12
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso pData(index1).motorbango < pData(index2).motorbango) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 13 orders by motor2ritsu descending and breaks ties on motorbango
                ' ascending, not on teiban. Example: motor2ritsu 40 with motorbango 12 against 40
                ' with motorbango 7 places motorbango 7 first.
                Case 13
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).motor2ritsu > pData(index2).motor2ritsu OrElse pData(index1).motor2ritsu = pData(index2).motor2ritsu AndAlso pData(index1).motorbango < pData(index2).motorbango)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 14 orders by boatbango ascending only, with no secondary key.
                Case 14
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso pData(index1).boatbango < pData(index2).boatbango) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 15 mirrors code 13 for boats: boat2ritsu descending, then boatbango
                ' ascending.
                Case 15
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).boat2ritsu > pData(index2).boat2ritsu OrElse pData(index1).boat2ritsu = pData(index2).boat2ritsu AndAlso pData(index1).boatbango < pData(index2).boatbango)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 29 orders by buhinkokan ascending, then teiban ascending, following the
                ' same pattern as code 4.
                Case 29
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).buhinkokan < pData(index2).buhinkokan OrElse pData(index1).buhinkokan = pData(index2).buhinkokan AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 30 orders by tenjiShinnyu ascending, then teiban ascending, so the smaller
                ' value comes first.
                Case 30
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).tenjiShinnyu < pData(index2).tenjiShinnyu OrElse pData(index1).tenjiShinnyu = pData(index2).tenjiShinnyu AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' This sorts by tenjiStartSort ascending, then by teiban.
                Case 31
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).tenjiStartSort < pData(index2).tenjiStartSort OrElse pData(index1).tenjiStartSort = pData(index2).tenjiStartSort AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 32 orders by tenjiTimeSort ascending, so smaller values lead, and ties fall
                ' back to teiban ascending.
                Case 32
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).tenjiTimeSort < pData(index2).tenjiTimeSort OrElse pData(index1).tenjiTimeSort = pData(index2).tenjiTimeSort AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 33 orders by sex ascending, then teiban ascending, so records that share a
                ' sex value stay in teiban order.
                Case 33
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).sex < pData(index2).sex OrElse pData(index1).sex = pData(index2).sex AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 34 orders by yoseiki ascending with a teiban ascending tie-break.
                Case 34
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).yoseiki < pData(index2).yoseiki OrElse pData(index1).yoseiki = pData(index2).yoseiki AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 35 switches to descending order on the main key: noryokuShisu uses >, while
                ' the teiban tie-break still uses <. Example: noryokuShisu 60 with teiban 3
                ' against 60 with teiban 1 places teiban 1 first, but 65 beats both.
                Case 35
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).noryokuShisu > pData(index2).noryokuShisu OrElse pData(index1).noryokuShisu = pData(index2).noryokuShisu AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 36 orders by kibetsuStarttiming ascending, so the smaller value comes
                ' first, with ties broken by teiban ascending.
                Case 36
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsuStarttiming < pData(index2).kibetsuStarttiming OrElse pData(index1).kibetsuStarttiming = pData(index2).kibetsuStarttiming AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 37 orders by kibetsuZenkokuShoRitsu descending, then teiban ascending.
                Case 37
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsuZenkokuShoRitsu > pData(index2).kibetsuZenkokuShoRitsu OrElse pData(index1).kibetsuZenkokuShoRitsu = pData(index2).kibetsuZenkokuShoRitsu AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 38 orders by kibetsu1chakuRitsu, kibetsu2RenRitsu and kibetsu3RenRitsu,
                ' each descending, then by teiban ascending.
                Case 38
                    While ptr <= pEnd
                        ' The three rate clauses each carry the equalities of the keys before
                        ' them. A record with a higher kibetsu1chakuRitsu therefore leads
                        ' regardless of its 2Ren and 3Ren values.
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsu1chakuRitsu > pData(index2).kibetsu1chakuRitsu OrElse
                            (pData(index1).kibetsu1chakuRitsu = pData(index2).kibetsu1chakuRitsu AndAlso pData(index1).kibetsu2RenRitsu > pData(index2).kibetsu2RenRitsu) OrElse
                            (pData(index1).kibetsu1chakuRitsu = pData(index2).kibetsu1chakuRitsu AndAlso pData(index1).kibetsu2RenRitsu = pData(index2).kibetsu2RenRitsu AndAlso pData(index1).kibetsu3RenRitsu > pData(index2).kibetsu3RenRitsu) OrElse
                            (pData(index1).kibetsu1chakuRitsu = pData(index2).kibetsu1chakuRitsu AndAlso pData(index1).kibetsu2RenRitsu = pData(index2).kibetsu2RenRitsu AndAlso pData(index1).kibetsu3RenRitsu = pData(index2).kibetsu3RenRitsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 39 uses the same three rates with kibetsu2RenRitsu leading, followed by
                ' kibetsu1chakuRitsu, kibetsu3RenRitsu and then teiban ascending.
                Case 39
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsu2RenRitsu > pData(index2).kibetsu2RenRitsu OrElse
                            (pData(index1).kibetsu2RenRitsu = pData(index2).kibetsu2RenRitsu AndAlso pData(index1).kibetsu1chakuRitsu > pData(index2).kibetsu1chakuRitsu) OrElse
                            (pData(index1).kibetsu2RenRitsu = pData(index2).kibetsu2RenRitsu AndAlso pData(index1).kibetsu1chakuRitsu = pData(index2).kibetsu1chakuRitsu AndAlso pData(index1).kibetsu3RenRitsu > pData(index2).kibetsu3RenRitsu) OrElse
                            (pData(index1).kibetsu2RenRitsu = pData(index2).kibetsu2RenRitsu AndAlso pData(index1).kibetsu1chakuRitsu = pData(index2).kibetsu1chakuRitsu AndAlso pData(index1).kibetsu3RenRitsu = pData(index2).kibetsu3RenRitsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 40 leads with kibetsu3RenRitsu, then kibetsu1chakuRitsu and
                ' kibetsu2RenRitsu, all descending, with teiban ascending last.
                Case 40
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsu3RenRitsu > pData(index2).kibetsu3RenRitsu OrElse
                            (pData(index1).kibetsu3RenRitsu = pData(index2).kibetsu3RenRitsu AndAlso pData(index1).kibetsu1chakuRitsu > pData(index2).kibetsu1chakuRitsu) OrElse
                            (pData(index1).kibetsu3RenRitsu = pData(index2).kibetsu3RenRitsu AndAlso pData(index1).kibetsu1chakuRitsu = pData(index2).kibetsu1chakuRitsu AndAlso pData(index1).kibetsu2RenRitsu > pData(index2).kibetsu2RenRitsu) OrElse
                            (pData(index1).kibetsu3RenRitsu = pData(index2).kibetsu3RenRitsu AndAlso pData(index1).kibetsu1chakuRitsu = pData(index2).kibetsu1chakuRitsu AndAlso pData(index1).kibetsu2RenRitsu = pData(index2).kibetsu2RenRitsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 41 applies the code 38 pattern to kibetsuSttApproach1chakuRitsu,
                ' kibetsuSttApproach2RenRitsu and kibetsuSttApproach3RenRitsu, each descending,
                ' then teiban ascending.
                Case 41
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsuSttApproach1chakuRitsu > pData(index2).kibetsuSttApproach1chakuRitsu OrElse
                            (pData(index1).kibetsuSttApproach1chakuRitsu = pData(index2).kibetsuSttApproach1chakuRitsu AndAlso pData(index1).kibetsuSttApproach2RenRitsu > pData(index2).kibetsuSttApproach2RenRitsu) OrElse
                            (pData(index1).kibetsuSttApproach1chakuRitsu = pData(index2).kibetsuSttApproach1chakuRitsu AndAlso pData(index1).kibetsuSttApproach2RenRitsu = pData(index2).kibetsuSttApproach2RenRitsu AndAlso pData(index1).kibetsuSttApproach3RenRitsu > pData(index2).kibetsuSttApproach3RenRitsu) OrElse
                            (pData(index1).kibetsuSttApproach1chakuRitsu = pData(index2).kibetsuSttApproach1chakuRitsu AndAlso pData(index1).kibetsuSttApproach2RenRitsu = pData(index2).kibetsuSttApproach2RenRitsu AndAlso pData(index1).kibetsuSttApproach3RenRitsu = pData(index2).kibetsuSttApproach3RenRitsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 42 leads with kibetsuSttApproach2RenRitsu, then
                ' kibetsuSttApproach1chakuRitsu and kibetsuSttApproach3RenRitsu, with teiban
                ' ascending last.
                Case 42
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsuSttApproach2RenRitsu > pData(index2).kibetsuSttApproach2RenRitsu OrElse
                            (pData(index1).kibetsuSttApproach2RenRitsu = pData(index2).kibetsuSttApproach2RenRitsu AndAlso pData(index1).kibetsuSttApproach1chakuRitsu > pData(index2).kibetsuSttApproach1chakuRitsu) OrElse
                            (pData(index1).kibetsuSttApproach2RenRitsu = pData(index2).kibetsuSttApproach2RenRitsu AndAlso pData(index1).kibetsuSttApproach1chakuRitsu = pData(index2).kibetsuSttApproach1chakuRitsu AndAlso pData(index1).kibetsuSttApproach3RenRitsu > pData(index2).kibetsuSttApproach3RenRitsu) OrElse
                            (pData(index1).kibetsuSttApproach2RenRitsu = pData(index2).kibetsuSttApproach2RenRitsu AndAlso pData(index1).kibetsuSttApproach1chakuRitsu = pData(index2).kibetsuSttApproach1chakuRitsu AndAlso pData(index1).kibetsuSttApproach3RenRitsu = pData(index2).kibetsuSttApproach3RenRitsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 43 leads with kibetsuSttApproach3RenRitsu, then
                ' kibetsuSttApproach1chakuRitsu and kibetsuSttApproach2RenRitsu, each descending,
                ' with teiban ascending last.
                Case 43
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).kibetsuSttApproach3RenRitsu > pData(index2).kibetsuSttApproach3RenRitsu OrElse
                            (pData(index1).kibetsuSttApproach3RenRitsu = pData(index2).kibetsuSttApproach3RenRitsu AndAlso pData(index1).kibetsuSttApproach1chakuRitsu > pData(index2).kibetsuSttApproach1chakuRitsu) OrElse
                            (pData(index1).kibetsuSttApproach3RenRitsu = pData(index2).kibetsuSttApproach3RenRitsu AndAlso pData(index1).kibetsuSttApproach1chakuRitsu = pData(index2).kibetsuSttApproach1chakuRitsu AndAlso pData(index1).kibetsuSttApproach2RenRitsu > pData(index2).kibetsuSttApproach2RenRitsu) OrElse
                            (pData(index1).kibetsuSttApproach3RenRitsu = pData(index2).kibetsuSttApproach3RenRitsu AndAlso pData(index1).kibetsuSttApproach1chakuRitsu = pData(index2).kibetsuSttApproach1chakuRitsu AndAlso pData(index1).kibetsuSttApproach2RenRitsu = pData(index2).kibetsuSttApproach2RenRitsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 44 orders by ninkiValue descending, so the larger value comes first, and
                ' ties go to the lower teiban.
                Case 44
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).ninkiValue > pData(index2).ninkiValue OrElse pData(index1).ninkiValue = pData(index2).ninkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Codes 45 to 48 share one shape, each with a single field descending and then
                ' teiban ascending. This one uses noryokuChiA.
                Case 45
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).noryokuChiA > pData(index2).noryokuChiA OrElse pData(index1).noryokuChiA = pData(index2).noryokuChiA AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 46 uses noryokuChiB descending with the teiban ascending tie-break.
                Case 46
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).noryokuChiB > pData(index2).noryokuChiB OrElse pData(index1).noryokuChiB = pData(index2).noryokuChiB AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 47 uses noryokuChiC descending with the teiban ascending tie-break.
                Case 47
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).noryokuChiC > pData(index2).noryokuChiC OrElse pData(index1).noryokuChiC = pData(index2).noryokuChiC AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 48 uses noryokuChiD descending with the teiban ascending tie-break.
                Case 48
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).noryokuChiD > pData(index2).noryokuChiD OrElse pData(index1).noryokuChiD = pData(index2).noryokuChiD AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 49 orders by seriesTokutenritsu descending, then teiban ascending. Example:
                ' 8.0 against 7.5 places the 8.0 record first, and two records at 8.0 follow
                ' teiban order.
                Case 49
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).seriesTokutenritsu > pData(index2).seriesTokutenritsu OrElse pData(index1).seriesTokutenritsu = pData(index2).seriesTokutenritsu AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 50 orders by series1Chakuritsu, series2Renritsu and series3Renritsu, each
                ' descending, then teiban ascending, following the same pattern as code 38.
                Case 50
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).series1Chakuritsu > pData(index2).series1Chakuritsu OrElse
                            (pData(index1).series1Chakuritsu = pData(index2).series1Chakuritsu AndAlso pData(index1).series2Renritsu > pData(index2).series2Renritsu) OrElse
                            (pData(index1).series1Chakuritsu = pData(index2).series1Chakuritsu AndAlso pData(index1).series2Renritsu = pData(index2).series2Renritsu AndAlso pData(index1).series3Renritsu > pData(index2).series3Renritsu) OrElse
                            (pData(index1).series1Chakuritsu = pData(index2).series1Chakuritsu AndAlso pData(index1).series2Renritsu = pData(index2).series2Renritsu AndAlso pData(index1).series3Renritsu = pData(index2).series3Renritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 51 leads with series2Renritsu, then series1Chakuritsu and series3Renritsu,
                ' with teiban ascending last.
                Case 51
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).series2Renritsu > pData(index2).series2Renritsu OrElse
                            (pData(index1).series2Renritsu = pData(index2).series2Renritsu AndAlso pData(index1).series1Chakuritsu > pData(index2).series1Chakuritsu) OrElse
                            (pData(index1).series2Renritsu = pData(index2).series2Renritsu AndAlso pData(index1).series1Chakuritsu = pData(index2).series1Chakuritsu AndAlso pData(index1).series3Renritsu > pData(index2).series3Renritsu) OrElse
                            (pData(index1).series2Renritsu = pData(index2).series2Renritsu AndAlso pData(index1).series1Chakuritsu = pData(index2).series1Chakuritsu AndAlso pData(index1).series3Renritsu = pData(index2).series3Renritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 52 leads with series3Renritsu, then series1Chakuritsu and series2Renritsu,
                ' with teiban ascending last.
                Case 52
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).series3Renritsu > pData(index2).series3Renritsu OrElse
                            (pData(index1).series3Renritsu = pData(index2).series3Renritsu AndAlso pData(index1).series1Chakuritsu > pData(index2).series1Chakuritsu) OrElse
                            (pData(index1).series3Renritsu = pData(index2).series3Renritsu AndAlso pData(index1).series1Chakuritsu = pData(index2).series1Chakuritsu AndAlso pData(index1).series2Renritsu > pData(index2).series2Renritsu) OrElse
                            (pData(index1).series3Renritsu = pData(index2).series3Renritsu AndAlso pData(index1).series1Chakuritsu = pData(index2).series1Chakuritsu AndAlso pData(index1).series2Renritsu = pData(index2).series2Renritsu AndAlso pData(index1).teiban < pData(index2).teiban))) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 53 orders by venusShisu descending, then teiban ascending.
                Case 53
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).venusShisu > pData(index2).venusShisu OrElse pData(index1).venusShisu = pData(index2).venusShisu AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Codes 54 to 60 are one-field descending sorts over odds1NinkiValue through
                ' odds7NinkiValue in turn, each tie-broken by teiban ascending. This one uses
                ' odds1NinkiValue.
                Case 54
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).odds1NinkiValue > pData(index2).odds1NinkiValue OrElse pData(index1).odds1NinkiValue = pData(index2).odds1NinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 55 uses odds2NinkiValue descending, then teiban ascending.
                Case 55
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).odds2NinkiValue > pData(index2).odds2NinkiValue OrElse pData(index1).odds2NinkiValue = pData(index2).odds2NinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 56 uses odds3NinkiValue descending, then teiban ascending.
                Case 56
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).odds3NinkiValue > pData(index2).odds3NinkiValue OrElse pData(index1).odds3NinkiValue = pData(index2).odds3NinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 57 uses odds4NinkiValue descending, then teiban ascending.
                Case 57
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).odds4NinkiValue > pData(index2).odds4NinkiValue OrElse pData(index1).odds4NinkiValue = pData(index2).odds4NinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 58 uses odds5NinkiValue descending, then teiban ascending.
                Case 58
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).odds5NinkiValue > pData(index2).odds5NinkiValue OrElse pData(index1).odds5NinkiValue = pData(index2).odds5NinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 59 uses odds6NinkiValue descending, then teiban ascending.
                Case 59
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).odds6NinkiValue > pData(index2).odds6NinkiValue OrElse pData(index1).odds6NinkiValue = pData(index2).odds6NinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 60 uses odds7NinkiValue descending, then teiban ascending.
                Case 60
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).odds7NinkiValue > pData(index2).odds7NinkiValue OrElse pData(index1).odds7NinkiValue = pData(index2).odds7NinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While
                ' Code 61 orders by totalNinkiValue descending, with ties broken by teiban
                ' ascending.
                Case 61
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).totalNinkiValue > pData(index2).totalNinkiValue OrElse pData(index1).totalNinkiValue = pData(index2).totalNinkiValue AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

                ' Code 62 orders by indexNumber descending, so the largest indexNumber leads, with
                ' teiban ascending for ties.
                Case 62
                    While ptr <= pEnd
                        If index2 = pEnd + 1 OrElse (index1 < mid + 1 AndAlso (pData(index1).indexNumber > pData(index2).indexNumber OrElse pData(index1).indexNumber = pData(index2).indexNumber AndAlso pData(index1).teiban < pData(index2).teiban)) Then
                            pTmp(ptr) = pData(index1)
                            index1 = index1 + 1
                        Else
                            pTmp(ptr) = pData(index2)
                            index2 = index2 + 1
                        End If
                        ptr = ptr + 1
                    End While

            End Select

            ' The copy-back is what leaves this subrange sorted in pData, where the parent call's
            ' merge reads it. Without it the parent would merge the unsorted originals.
            Dim i = pStart
            ' Only pStart..pEnd is copied, the same slots the merge wrote. Records outside the
            ' range, and pTmp slots owned by sibling calls, are left as they are.
            While i <= pEnd
                pData(i) = pTmp(i)
                i = i + 1
            End While

        Catch ex As OperationCanceledException
            ' Cancellation is rethrown as is. Throw without an operand keeps the original stack
            ' trace for the caller.
            Throw

        Catch ex As Exception
            ' Any other exception is likewise rethrown without being wrapped or recovered. This
            ' includes an IndexOutOfRangeException from a pTmp shorter than pEnd + 1, or from a
            ' negative pStart.
            Throw

        End Try
    End Sub

#End Region

End Class
