' Finds partitions on disk sections by scanning raw blocks for three kinds of partition records
' and turns each hit into a LayoutParser.ItemReference. ScanPartitions reads 128-byte
' GptPartitionEntry records. ScanVolumeRanges tries many blocks as boot records through the
' recursive ScanMbrChain. ReadPartitionEntries reads PartitionHeader records with big-endian
' fields. Each scanner adds the end offset of every partition it accepts to the section's shared
' PartitionEnds list, checking for repeats before each add, and the scanners hand back partial
' results once BusyIndicator reports a cancel.
Imports System.Runtime.InteropServices

Friend Module PartitionTypes
	''' <summary>
	''' Maps a type GUID to a display string by comparing its uppercase hyphenated text with each
	''' decoded key in turn; the first matching Case wins, several keys share one result string, and
	''' a GUID with no case yields String.Empty, which callers treat as unknown.
	''' </summary>
	Private Function LookupPartitionType(ByVal typeGuid As Guid) As String
		Dim sDisk As String = typeGuid.ToString.ToUpper
		Select Case sDisk
			Case ResourceDecoder.GetString(1984640239) : Return ResourceDecoder.GetString(1984639669)
			Case ResourceDecoder.GetString(1984640194) : Return ResourceDecoder.GetString(1984639658)
			Case ResourceDecoder.GetString(1984640021) : Return ResourceDecoder.GetString(1984639638)
			Case ResourceDecoder.GetString(1984640104) : Return ResourceDecoder.GetString(1984639737)
			Case ResourceDecoder.GetString(1984640067) : Return ResourceDecoder.GetString(1984639721)
			Case ResourceDecoder.GetString(1984640918) : Return ResourceDecoder.GetString(1984639703)
			Case ResourceDecoder.GetString(1984641950) : Return ResourceDecoder.GetString(1984639544)
			Case ResourceDecoder.GetString(1984641099) : Return ResourceDecoder.GetString(1984639523)
			Case ResourceDecoder.GetString(1984641001) : Return ResourceDecoder.GetString(1984639605)
			Case ResourceDecoder.GetString(1984640828) : Return ResourceDecoder.GetString(1984639584)
			Case ResourceDecoder.GetString(1984640791) : Return ResourceDecoder.GetString(1984639575)
			Case ResourceDecoder.GetString(1984640874) : Return ResourceDecoder.GetString(1984638386)
			Case ResourceDecoder.GetString(1984640701) : Return ResourceDecoder.GetString(1984638369)
			Case ResourceDecoder.GetString(1984640656) : Return ResourceDecoder.GetString(1984638354)
			Case ResourceDecoder.GetString(1984641561) : Return ResourceDecoder.GetString(1984638462)
			Case ResourceDecoder.GetString(1984641988) : Return ResourceDecoder.GetString(1984638437)
			Case ResourceDecoder.GetString(1984640747) : Return ResourceDecoder.GetString(1984638422)
			Case ResourceDecoder.GetString(1984641644) : Return ResourceDecoder.GetString(1984638407)
			Case ResourceDecoder.GetString(1984640574) : Return ResourceDecoder.GetString(1984638259)
			Case ResourceDecoder.GetString(1984640283) : Return ResourceDecoder.GetString(1984638237)
			Case ResourceDecoder.GetString(1984642033) : Return ResourceDecoder.GetString(1984638216)
			Case ResourceDecoder.GetString(1984640410) : Return ResourceDecoder.GetString(1984638331)
			Case ResourceDecoder.GetString(1984640366) : Return ResourceDecoder.GetString(1984638310)
			Case ResourceDecoder.GetString(1984640321) : Return ResourceDecoder.GetString(1984638296)
			Case ResourceDecoder.GetString(1984640493) : Return ResourceDecoder.GetString(1984638275)
			Case ResourceDecoder.GetString(1984641823) : Return ResourceDecoder.GetString(1984638133)
			Case ResourceDecoder.GetString(1984641906) : Return ResourceDecoder.GetString(1984638120)
			Case ResourceDecoder.GetString(1984641861) : Return ResourceDecoder.GetString(1984638310)
			Case ResourceDecoder.GetString(1984640448) : Return ResourceDecoder.GetString(1984638275)
			Case ResourceDecoder.GetString(1984641779) : Return ResourceDecoder.GetString(1984638115)
			Case ResourceDecoder.GetString(1984641688) : Return ResourceDecoder.GetString(1984638092)
			Case ResourceDecoder.GetString(1984640529) : Return ResourceDecoder.GetString(1984638197)
			Case ResourceDecoder.GetString(1984640612) : Return ResourceDecoder.GetString(1984638182)
			Case ResourceDecoder.GetString(1984639423) : Return ResourceDecoder.GetString(1984638160)
			Case ResourceDecoder.GetString(1984641734) : Return ResourceDecoder.GetString(1984638002)
			Case ResourceDecoder.GetString(1984639378) : Return ResourceDecoder.GetString(1984637979)
			Case ResourceDecoder.GetString(1984639461) : Return ResourceDecoder.GetString(1984637958)
			Case ResourceDecoder.GetString(1984639288) : Return ResourceDecoder.GetString(1984638065)
			Case ResourceDecoder.GetString(1984639251) : Return ResourceDecoder.GetString(1984638044)
			Case ResourceDecoder.GetString(1984639334) : Return ResourceDecoder.GetString(1984638025)
			Case ResourceDecoder.GetString(1984639161) : Return ResourceDecoder.GetString(1984638900)
			Case ResourceDecoder.GetString(1984639116) : Return ResourceDecoder.GetString(1984638880)
			Case ResourceDecoder.GetString(1984639207) : Return ResourceDecoder.GetString(1984638856)
			Case ResourceDecoder.GetString(1984639034) : Return ResourceDecoder.GetString(1984638970)
			Case ResourceDecoder.GetString(1984638989) : Return ResourceDecoder.GetString(1984638956)
			Case ResourceDecoder.GetString(1984639072) : Return ResourceDecoder.GetString(1984638950)
			Case ResourceDecoder.GetString(1984639931) : Return ResourceDecoder.GetString(1984638928)
			Case ResourceDecoder.GetString(1984639886) : Return ResourceDecoder.GetString(1984638778)
			Case ResourceDecoder.GetString(1984639969) : Return ResourceDecoder.GetString(1984638753)
			Case ResourceDecoder.GetString(1984639796) : Return ResourceDecoder.GetString(1984638735)
			Case ResourceDecoder.GetString(1984639759) : Return ResourceDecoder.GetString(1984638837)
			Case ResourceDecoder.GetString(1984639842) : Return ResourceDecoder.GetString(1984638813)
			Case ResourceDecoder.GetString(1984641607) : Return ResourceDecoder.GetString(1984638797)
			Case Else
				Return String.Empty
		End Select
	End Function
	''' <summary>
	''' True exactly when LookupPartitionType has a case for the GUID, since it returns String.Empty
	''' only from its Case Else.
	''' </summary>
	Friend Function HasPartitionType(ByVal typeGuid As Guid) As Boolean
		Return PartitionTypes.LookupPartitionType(typeGuid) <> String.Empty
	End Function
	''' <summary>
	''' Falls back to the uppercase GUID text, the same form LookupPartitionType matches on.
	''' </summary>
	Friend Function GetPartitionTypeOrGuid(ByVal typeGuid As Guid) As String
		Dim sDisk As String = PartitionTypes.LookupPartitionType(typeGuid)
		If sDisk = String.Empty Then
			Return typeGuid.ToString().ToUpper()
		Else
			Return sDisk
		End If
	End Function
	''' <summary>
	''' For each section, reads candidate entries from a fixed set of blocks and returns the
	''' recognized ones as named items. Into ayOut it adds an unnamed copy of each data-type entry
	''' and the gaps found by FindGaps. Entry LBAs are scaled by oeparStart before use, and the end
	''' of every kept entry goes into the section's PartitionEnds.
	''' </summary>
	Friend Function ScanPartitions(ayThis As List(Of DiskModel.DiskSection), ayOut As List(Of DiskModel.DiskSection)) As List(Of DiskModel.DiskSection)
		Dim alFound As New List(Of DiskModel.DiskSection)
		' oDsk and partInfo are reused for every block and entry read below.
		Dim oDsk As DiskModel.BlockInfo = DiskModel.NewBlock
		Dim partInfo As New GptPartitionEntry
		For Each oThis As DiskModel.DiskSection In ayThis
			Trace.Assert(oThis IsNot Nothing)
			Dim alEPar As New List(Of LayoutParser.ItemReference)
			' Default scale factor for LBAs, e.g. oThis.BytesPerSector = 4096 gives 8. If the eight-byte
			' signature is found at block index 1..15, that index replaces it. A header found at 8
			' turns StartLba 2048 into 16384.
			Dim oeparStart As Long = oThis.BytesPerSector \ 512
			' Only blocks 1..15 are tested, so block 0 never sets the scale.
			For iEpar As Integer = 1 To 15
				If oThis.TryGetBlock(iEpar, oDsk) Then
					' Compares the first eight bytes of the block with a fixed signature; the
					' first matching block in the range ends the search.
					If oDsk.Bytes(0) = 69 AndAlso oDsk.Bytes(1) = 70 AndAlso oDsk.Bytes(2) = 73 AndAlso oDsk.Bytes(3) = 32 AndAlso oDsk.Bytes(4) = 80 AndAlso oDsk.Bytes(5) = 65 AndAlso oDsk.Bytes(6) = 82 AndAlso oDsk.Bytes(7) = 84 Then
						oeparStart = iEpar
						Exit For
					End If
				End If
			Next
			' Only the first 4001 blocks and the 1000 blocks before oThis.Length are searched, 5001
			' offsets in all.
			Dim alOfs As New List(Of Long)(10000)
			For iSekt As Long = 0 To 4000
				alOfs.Add(iSekt)
			Next
			' For a section of at most 4001 blocks this range overlaps the first one, so some
			' offsets are read twice; RemoveDuplicates later absorbs the repeated entries.
			For iSekt As Long = oThis.Length - 1000 To oThis.Length - 1
				alOfs.Add(iSekt)
			Next
			For Each iOfs As Long In alOfs
				Application.DoEvents()
				' On cancel, only what earlier sections produced is returned: the current
				' section's alEPar has not yet been copied into alFound, and the final
				' RemoveDuplicates is skipped.
				If BusyIndicator.IsCancelled() Then Return alFound
				If oThis.TryGetBlock(iOfs, oDsk) Then
					' Four 128-byte entries per block at offsets 0, 128, 256 and 384 cover the
					' block's first 512 bytes.
					For iPartNa As Integer = 0 To 3
						oDsk.ReadStructure(iPartNa * 128, 128, partInfo)
						If partInfo.IsRecognizedPartition() Then
							' Example with scale 8: StartLba 2048 and EndLba 4095 give a sector
							' count of 2048, so the item starts at 16384 and is 16384 long; the
							' named copy below uses the same numbers.
							If partInfo.IsDataPartition() Then ayOut.Add(New LayoutParser.ItemReference(partInfo.StartLba * oeparStart, partInfo.GetSectorCount() * oeparStart, oThis, String.Empty, String.Empty))
							Dim oThat As New LayoutParser.ItemReference(partInfo.StartLba * oeparStart, partInfo.GetSectorCount() * oeparStart, oThis, partInfo.GetDisplayName(), String.Empty)
							oThat.SetRole(DiskModel.SectionRole.DataUserOrMedia)
							alEPar.Add(oThat)
						End If
					Next
				End If
			Next
			' The same entry can be read from more than one block, so later copies with the same
			' Key are dropped.
			PartitionTypes.RemoveDuplicates(alEPar)
			' FindGaps compares each item with the next one, so it works on the list in this
			' sorted order.
			alEPar.Sort()
			For Each oEpar As LayoutParser.ItemReference In alEPar
				alFound.Add(oEpar)
				' End offsets are recorded once each in oThis.PartitionEnds.
				Dim lEnd As Long = oEpar.Start + oEpar.Length
				If Not oThis.PartitionEnds.Contains(lEnd) Then oThis.PartitionEnds.Add(lEnd)
			Next
			ayOut.AddRange(PartitionTypes.FindGaps(alEPar, oThis))
		Next
		' Entries from different sections with the same Key are reduced to the first one found.
		PartitionTypes.RemoveDuplicates(alFound)
		Return alFound
	End Function
	''' <summary>
	''' Changes the caller's list in place; the HashSet gives quick membership checks, and each
	''' RemoveAt shifts the rest of the list down.
	''' </summary>
	Private Sub RemoveDuplicates(alInput As List(Of LayoutParser.ItemReference))
		Dim ayGuid As New HashSet(Of String)
		Dim iNit As Integer = 0
		' Keeps the first item for each Key. The index does not advance after a removal,
		' because the next item has moved into place.
		Do While iNit < alInput.Count
			If ayGuid.Contains(alInput(iNit).Key) Then
				alInput.RemoveAt(iNit)
				Continue Do
			End If
			ayGuid.Add(alInput(iNit).Key)
			iNit += 1
		Loop
	End Sub
	''' <summary>
	''' Same first-wins, in-place removal as the ItemReference overload, for lists typed by
	''' DiskSection.
	''' </summary>
	Private Sub RemoveDuplicates(alInput As List(Of DiskModel.DiskSection))
		Dim ayGuid As New HashSet(Of String)
		Dim iNit As Integer = 0
		Do While iNit < alInput.Count
			If ayGuid.Contains(alInput(iNit).Key) Then
				alInput.RemoveAt(iNit)
				Continue Do
			End If
			ayGuid.Add(alInput(iNit).Key)
			iNit += 1
		Loop
	End Sub
	''' <summary>
	''' Reports unpartitioned stretches of oThis as unnamed items; only stretches longer than
	''' 2097152 are kept, so small spacing between partitions is ignored.
	''' </summary>
	Private Function FindGaps(ayEpar As List(Of LayoutParser.ItemReference), oThis As DiskModel.DiskSection) As List(Of DiskModel.DiskSection)
		Dim i As Int32
		Dim ayOUt As New List(Of DiskModel.DiskSection)
		' The empty case has no size threshold.
		If ayEpar.Count = 0 Then
			' With no partitions, the whole range 0..oThis.Length is reported as one gap.
			ayOUt.Add(New LayoutParser.ItemReference(0, oThis.Length, oThis, String.Empty, String.Empty))
		Else
			For i = 0 To ayEpar.Count - 2
				' Example: item i at 2048 with length 1000000 ends at 1002048; if item i+1 starts
				' at 4000000 the gap is 2997952, above the threshold, so a gap item at 1002048 of
				' that length is added. Overlapping items give a negative value and are never
				' reported.
				Dim lGap = ayEpar.Item(i + 1).Start - (ayEpar.Item(i).Start + ayEpar.Item(i).Length)
				If lGap > 2097152 Then
					ayOUt.Add(New LayoutParser.ItemReference(ayEpar(i).Start + ayEpar(i).Length, lGap, oThis, String.Empty, String.Empty))
				End If
			Next
			Dim oLast As LayoutParser.ItemReference = ayEpar.Item(ayEpar.Count - 1)
			' Also report the space between the last partition's end and oThis.Length.
			Dim lEndGap = oThis.Length - (oLast.Start + oLast.Length)
			If lEndGap > 2097152 Then
				ayOUt.Add(New LayoutParser.ItemReference(oLast.Start + oLast.Length, lEndGap, oThis, String.Empty, String.Empty))
			End If
		End If
		Return ayOUt
	End Function
	''' <summary>
	''' Reads one boot record at block lsRecord, checks all four slots before using any, then
	''' follows chain slots (types &amp;H5 and 15) by recursion and adds the others as items.
	''' lsABSOLUTE is the block of the first chained record, against which later chain links are
	''' measured; recurs is the depth.
	''' </summary>
	Private Sub ScanMbrChain(ByVal oThis As DiskModel.DiskSection, ByVal lsRecord As Long, ByVal lsABSOLUTE As Long, ByVal alLinuxParts As List(Of DiskModel.DiskSection), ByVal alParts As List(Of DiskModel.DiskSection), ByVal recurs As Int32, ByVal bIncludeAll As Boolean)
		Trace.Assert(oThis IsNot Nothing, ResourceDecoder.GetString(1984638641))
		Const MaxForCircularReference = 100
		' Depth over 100 ends the walk, so a chain that points back to an earlier record cannot
		' recurse without end.
		If recurs > MaxForCircularReference Then Exit Sub
		If recurs > 0 OrElse lsRecord = 0 Then ErrorLogger.Log(String.Format(ResourceDecoder.GetString(1984638634), lsRecord, lsABSOLUTE, recurs))
		Application.DoEvents()
		If BusyIndicator.IsCancelled() Then Exit Sub
		Dim oBlock As DiskModel.BlockInfo = DiskModel.NewBlock
		If Not oThis.TryGetBlock(lsRecord, oBlock) Then Exit Sub
		' Byte 510 and byte 511 must each be one of the listed values; unlike IsValidBootSector,
		' any pairing of them is accepted here.
		If Not oBlock.Bytes(510) = 85 AndAlso Not oBlock.Bytes(510) = 222 Then Exit Sub
		If Not oBlock.Bytes(511) = 170 AndAlso Not oBlock.Bytes(511) = 187 AndAlso Not oBlock.Bytes(511) = 173 Then Exit Sub
		' Filling and checking all slots first means one bad slot rejects the whole record, and no
		' deeper record in the chain is read either.
		Dim oEparEntries(3) As MbrPartitionSlot

		For iSlot = 0 To 3
			With oEparEntries(iSlot)
				Dim iStatus As Byte = oBlock.Bytes(446 + (iSlot * 16))
				.PartitionType = oBlock.Bytes(446 + (iSlot * 16) + 4)
				' Field offsets within each 16-byte slot: status at +0, type at +4, start at +8,
				' count at +12. Start and count are multiplied before the integer division, so
				' with oThis.BytesPerSector = 4096 a start of 2048 becomes 2048 * 4096 \ 512 = 16384.
				.StartSector = BitConverter.ToUInt32(oBlock.Bytes, (446 + (iSlot * 16) + 8)) * oThis.BytesPerSector \ 512
				.SectorCount = BitConverter.ToUInt32(oBlock.Bytes, (446 + (iSlot * 16) + 12)) * oThis.BytesPerSector \ 512
				ErrorLogger.Log(ResourceDecoder.GetString(1984638708), iSlot, .PartitionType, .StartSector, .SectorCount)
				' An unused slot must be all zero, status included; any leftover value rejects the
				' record.
				If .PartitionType = 0 Then
					If .StartSector > 0 OrElse .SectorCount > 0 Then Exit Sub
					If iStatus <> 0 Then Exit Sub
				' A used slot needs a start in 1..oThis.Length, at least 63 sectors, and a status
				' byte of 0 or 128.
				ElseIf .StartSector = 0 OrElse .StartSector > oThis.Length OrElse .SectorCount < 63 OrElse (iStatus <> 0 AndAlso iStatus <> 128) Then
					Exit Sub
				End If
			End With
		Next

		' Reported only when a record other than block 0 is accepted at the top level.
		If lsRecord <> 0 AndAlso recurs = 0 Then Reporter.Report(ResourceDecoder.GetString(1984638667), lsRecord, oThis.Name)
		For iSlot = 0 To 3
			With oEparEntries(iSlot)
				If .PartitionType = 0 Then Continue For
				If .PartitionType = &H5 Or .PartitionType = 15 Then
					' Example: from a top record at block 0 (lsABSOLUTE 0), a type &H5 slot with
					' start 1000 recurses to record 1000 with lsABSOLUTE 1000. There a chain slot
					' with start 500 leads to record 1000 + 500 = 1500 with lsABSOLUTE still 1000,
					' while a data slot with start 63 becomes an item at 1063.
					ScanMbrChain(oThis, lsABSOLUTE + .StartSector, If(recurs = 0, lsABSOLUTE + .StartSector, lsABSOLUTE), alLinuxParts, alParts, recurs + 1, bIncludeAll)
					Continue For
				End If
				' sName is computed before the filters because the keyword test below uses it.
				Dim sName As String = PartitionTypes.GetMbrTypeDescription(.PartitionType)
				Select Case .PartitionType
					' These types go to alLinuxParts, and their ends go to oThis.PartitionEnds,
					' whatever bIncludeAll is.
					Case &H83, &H8E, &HFD
						' These alLinuxParts entries get no name and no role here.
						alLinuxParts.Add(New LayoutParser.ItemReference(lsRecord + .StartSector, .SectorCount, oThis, String.Empty, String.Empty))
						Dim lEnd As Int64 = lsRecord + .StartSector + .SectorCount
						If Not oThis.PartitionEnds.Contains(lEnd) Then oThis.PartitionEnds.Add(lEnd)
				End Select

				' When bIncludeAll is False, types &H42 and 253 are left out of alParts. So
				' are types whose description contains the keyword.
				If Not bIncludeAll Then
					Select Case .PartitionType
						' Since 253 is &HFD, with bIncludeAll False those entries end up only in
						' alLinuxParts.
						Case &H42, 253
							Continue For
					End Select

					If sName.Contains(ResourceDecoder.GetString(1984652426)) Then Continue For
				End If
				' &HEE slots are never added to alParts, even when bIncludeAll is True.
				If .PartitionType = &HEE Then Continue For

				' Logical entries are relative to the boot record that holds them (lsRecord), not
				' to lsABSOLUTE.
				Dim oThat As New LayoutParser.ItemReference(lsRecord + .StartSector, .SectorCount, oThis, sName, String.Empty)
				oThat.SetRole(DiskModel.SectionRole.DataStartupFirmaware)
				alParts.Add(oThat)

				' The size is logged as SectorCount * 512 bytes.
				ErrorLogger.Log(String.Format(ResourceDecoder.GetString(1984638498), lsRecord, iSlot, (lsRecord + .StartSector), Dialogs.FormatSize(.SectorCount * 512), sName, .StartSector))

			End With

		Next

	End Sub
	''' <summary>
	''' Names a one-byte slot type; &amp;H6 and &amp;HE share a string, and any code not listed is
	''' formatted into a template string.
	''' </summary>
	Friend Function GetMbrTypeDescription(ByVal typeCode As Byte) As String
		Select Case typeCode
			Case &H4 : Return ResourceDecoder.GetString(1984638551)
			Case &H5 : Return ResourceDecoder.GetString(1984638529)
			Case &H6 : Return ResourceDecoder.GetString(1984637344)
			Case &H7 : Return ResourceDecoder.GetString(1984637332)
			Case &HB : Return ResourceDecoder.GetString(1984637436)
			Case &HC : Return ResourceDecoder.GetString(1984637422)
			Case &HE : Return ResourceDecoder.GetString(1984637344)
			Case &HF : Return ResourceDecoder.GetString(1984637410)
			Case &H3C : Return ResourceDecoder.GetString(1984637387)
			Case &H83 : Return ResourceDecoder.GetString(1984647219)
			Case &H84 : Return ResourceDecoder.GetString(1984637233)
			Case &HA5 : Return ResourceDecoder.GetString(1984637199)
			Case &HAF : Return ResourceDecoder.GetString(1984637309)
			Case &HA8 : Return ResourceDecoder.GetString(1984637290)
			Case &HFD : Return ResourceDecoder.GetString(1984638437)
			Case &H42 : Return ResourceDecoder.GetString(1984637274)
			Case &HEE : Return ResourceDecoder.GetString(1984637106)
			Case &HFB : Return ResourceDecoder.GetString(1984637073)
			Case Else : Return String.Format(ResourceDecoder.GetString(1984637059), typeCode)
		End Select
	End Function
	Friend Function ScanVolumeRanges(ByVal alInput As List(Of DiskModel.DiskSection), ByVal alLinuxParts As List(Of DiskModel.DiskSection), ByVal bIncludeAll As Boolean) As List(Of DiskModel.DiskSection)
		Dim alFound As New List(Of DiskModel.DiskSection)
		Dim alChain As New List(Of DiskModel.DiskSection)
		Trace.Assert(alInput IsNot Nothing, ResourceDecoder.GetString(1984637146))
		For Each oSection As DiskModel.DiskSection In alInput
			ErrorLogger.Log(oSection.Name)
			' Every block 0..8192 is tried as a boot record, 8193 calls per section. alChain is
			' cleared each time so alFound gets each block's results once, while alLinuxParts
			' accumulates across all calls.
			For iEpar As Int64 = 0 To 8192
				alChain.Clear()
				' After a cancel each remaining call returns at its cancel check, so the loop runs
				' to its end with partial results.
				ScanMbrChain(oSection, iEpar, iEpar, alLinuxParts, alChain, 0, bIncludeAll)
				alFound.AddRange(alChain)
				For Each oPart As DiskModel.DiskSection In alChain
					' The cast holds because ScanMbrChain only adds ItemReference objects to
					' alChain.
					Dim lEnd As Int64 = CType(oPart, LayoutParser.ItemReference).Start + CType(oPart, LayoutParser.ItemReference).Length
					If Not oSection.PartitionEnds.Contains(lEnd) Then oSection.PartitionEnds.Add(lEnd)
				Next
			Next
		Next
		Return alFound
	End Function
	''' <summary>
	''' Reads PartitionHeader records from blocks 0..1000 of each section, two per block at byte
	''' offsets 0 and 256, and returns each valid one as an item named from its label and type, with
	''' role DataBackup.
	''' </summary>
	Friend Function ReadPartitionEntries(alInput As List(Of DiskModel.DiskSection)) As List(Of DiskModel.DiskSection)
		Dim alFound As New List(Of DiskModel.DiskSection)
		Dim oDsk As DiskModel.BlockInfo = DiskModel.NewBlock
		Dim p As PartitionHeader
		For Each oSection In alInput
			For iBlock As Integer = 0 To 1000
				Application.DoEvents()
				If BusyIndicator.IsCancelled() Then Return alFound
				If oSection.TryGetBlock(iBlock, oDsk) Then
					' A fresh PartitionHeader per block; each ReadStructure reads
					' Marshal.SizeOf(p) bytes, which the field offsets put at 116.
					p = New PartitionHeader
					For iHalf As Integer = 0 To 1
						oDsk.ReadStructure(iHalf * 256, Marshal.SizeOf(p), p)
						If p.IsValid() Then
							' An entry that passes oSection.Length is skipped; one may end exactly at it.
							If p.GetStartOffset() + p.GetLength() > oSection.Length Then
								ErrorLogger.Log(ResourceDecoder.GetString(1984637132), p.GetStartOffset(), p.GetLength(), oSection.Length)
								' Continue For goes on to the next half of the same block, not the
								' next block.
								Continue For
							End If
							Dim oPart As New LayoutParser.ItemReference(p.GetStartOffset(), p.GetLength(), oSection, p.GetLabel() & ResourceDecoder.GetString(1984652899) & p.GetPartitionTypeName(), String.Empty)
							oPart.SetRole(DiskModel.SectionRole.DataBackup)
							alFound.Add(oPart)
							Dim lEnd As Int64 = oPart.Start + oPart.Length
							If Not oSection.PartitionEnds.Contains(lEnd) Then oSection.PartitionEnds.Add(lEnd)
							ErrorLogger.Log(ResourceDecoder.GetString(1984636970))
						End If
					Next
				End If
			Next
		Next
		Return alFound
	End Function
	''' <summary>
	''' Accepts only the two byte pairs tested at offsets 510 and 511; Bytes must hold at least 512
	''' bytes or the indexing throws.
	''' </summary>
	Friend Function IsValidBootSector(ByVal ay As DiskModel.BlockInfo) As Boolean
		If ay.Bytes(510) = 85 AndAlso ay.Bytes(511) = 170 Then Return True
		If ay.Bytes(510) = 222 AndAlso ay.Bytes(511) = 173 Then Return True
		Return False
	End Function
	''' <summary>
	''' Same test on a raw byte array.
	''' </summary>
	Friend Function IsValidBootSector(ByVal by() As Byte) As Boolean
		If by(510) = 85 AndAlso by(511) = 170 Then Return True
		If by(510) = 222 AndAlso by(511) = 173 Then Return True
		Return False
	End Function
	Friend Delegate Sub MessageCallback(ByVal sText As String, ByVal asKeyword As String)
	''' <summary>
	''' One decoded slot; StartSector and SectorCount already hold the raw value multiplied by
	''' BytesPerSector and divided by 512.
	''' </summary>
	Private Structure MbrPartitionSlot
		Friend PartitionType As Byte
		Friend StartSector As Int64
		Friend SectorCount As Int64
	End Structure
	''' <summary>
	''' Maps one record byte for byte: 4-byte fields plus two 32-byte text fields at fixed offsets,
	''' 116 bytes in all; numeric fields other than Signature pass through Dialogs.FromBigEndian
	''' before use.
	''' </summary>
	<StructLayout(LayoutKind.Explicit, Pack:=1)>
	Private NotInheritable Class PartitionHeader
		<FieldOffset(0)> Private Signature As UInt32
		<FieldOffset(4)> Private MapBlockCount As UInt32
		<FieldOffset(8)> Private PhysicalStart As UInt32
		<FieldOffset(12)> Private BlockCount As UInt32
		<FieldOffset(16)>
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Private PartitionName As String
		<FieldOffset(48)>
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Private PartitionType As String
		<FieldOffset(80)> Private LogicalDataStart As UInt32
		<FieldOffset(84)> Private DataCount As UInt32
		<FieldOffset(88)> Private Status As UInt32
		<FieldOffset(92)> Private BootStart As UInt32
		<FieldOffset(96)> Private BootSize As UInt32
		<FieldOffset(100)> Private BootAddress As UInt32
		<FieldOffset(104)> Private BootAddress2 As UInt32
		<FieldOffset(108)> Private BootEntry As UInt32
		<FieldOffset(112)> Private BootEntry2 As UInt32

		Public Sub New()
		End Sub
		Friend Function GetStartOffset() As Int64
			' Used directly as the item start, with no BytesPerSector scaling, unlike the other
			' two scanners.
			Return Dialogs.FromBigEndian(PhysicalStart)
		End Function
		Friend Function GetLength() As Int64
			Return Dialogs.FromBigEndian(BlockCount)
		End Function
		''' <summary>
		''' Normalizes the type text: trims, uppercases, removes a six-character prefix when it
		''' matches, and maps five listed names to String.Empty, which makes IsValid reject the
		''' record.
		''' </summary>
		Friend Function GetPartitionTypeName() As String
			Dim sType As String = PartitionType.Trim.ToUpper
			If sType.Length = 0 Then Return String.Empty
			If Left(sType, 6) = ResourceDecoder.GetString(1984641250) Then sType = sType.Remove(0, 6)

			Select Case sType
				Case ResourceDecoder.GetString(1984641239), ResourceDecoder.GetString(1984641219), ResourceDecoder.GetString(1984641072), ResourceDecoder.GetString(1984641063), ResourceDecoder.GetString(1984641050)
					Return String.Empty
			End Select

			Return sType
		End Function
		''' <summary>
		''' Checks run in order and the first failure returns False, logged for every check after
		''' the signature; rejected are a zero map count, a zero start, DataCount above BlockCount,
		''' or a type name that normalizes to empty.
		''' </summary>
		Friend Function IsValid() As Boolean
			If Signature <> &H4D50 Then Return False
			If Dialogs.FromBigEndian(MapBlockCount) = 0 Then
				ErrorLogger.Log(ResourceDecoder.GetString(1984641032))
				Return False
			End If
			If Dialogs.FromBigEndian(PhysicalStart) = 0 Then
				ErrorLogger.Log(ResourceDecoder.GetString(1984641149))
				Return False
			End If
			If Dialogs.FromBigEndian(DataCount) > Dialogs.FromBigEndian(BlockCount) Then
				ErrorLogger.Log(ResourceDecoder.GetString(1984641137), Dialogs.FromBigEndian(DataCount), Dialogs.FromBigEndian(BlockCount))
				Return False
			End If
			If GetPartitionTypeName() = String.Empty Then
				ErrorLogger.Log(ResourceDecoder.GetString(1984641119))
				Return False
			End If
			Return True
		End Function
		Friend Function GetLabel() As String
			Return PartitionName.Trim
		End Function
	End Class
	''' <summary>
	''' Maps one 128-byte entry: two 16-byte GUIDs, start and inclusive end LBA, attributes, and a
	''' 36-character UTF-16 name at offset 56, so 56 + 72 = 128 bytes, the size ScanPartitions
	''' reads.
	''' </summary>
	<StructLayout(LayoutKind.Explicit, Pack:=1, CharSet:=CharSet.Unicode)>
	Private NotInheritable Class GptPartitionEntry
		<FieldOffset(0), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
		Private TypeGuid() As Byte
		<FieldOffset(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
		Private UniqueGuid() As Byte
		<FieldOffset(32)>
		Friend StartLba As Int64
		<FieldOffset(40)>
		Private EndLba As Int64
		<FieldOffset(48)>
		Private Attributes As Int64
		<FieldOffset(56), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=36)> Friend Name As String
		''' <summary>
		''' Both arrays start at 16 bytes because New Guid needs exactly 16.
		''' </summary>
		Public Sub New()
			TypeGuid = New Byte(15) {}
			UniqueGuid = New Byte(15) {}
		End Sub
		''' <summary>
		''' Rejects negative starts, empty or reversed ranges, and spans over 2199023255552 LBAs,
		''' then accepts only type GUIDs in a fixed set rebuilt on every call; the Catch returns
		''' False if the GUID cannot be built.
		''' </summary>
		Friend Function IsRecognizedPartition() As Boolean
			If StartLba < 0 Then Return False
			If EndLba <= StartLba Then Return False
			If EndLba - StartLba > 2199023255552D Then Return False
			Dim aa As New HashSet(Of String)
			aa.Add(ResourceDecoder.GetString(1984641099))
			aa.Add(ResourceDecoder.GetString(1984641950))
			aa.Add(ResourceDecoder.GetString(1984642033))
			aa.Add(ResourceDecoder.GetString(1984641988))
			aa.Add(ResourceDecoder.GetString(1984641823))
			aa.Add(ResourceDecoder.GetString(1984641906))
			aa.Add(ResourceDecoder.GetString(1984641861))
			aa.Add(ResourceDecoder.GetString(1984641688))
			aa.Add(ResourceDecoder.GetString(1984641779))
			aa.Add(ResourceDecoder.GetString(1984641734))
			aa.Add(ResourceDecoder.GetString(1984641561))
			aa.Add(ResourceDecoder.GetString(1984641644))
			aa.Add(ResourceDecoder.GetString(1984641607))
			aa.Add(ResourceDecoder.GetString(1984640410))
			aa.Add(ResourceDecoder.GetString(1984640493))
			aa.Add(ResourceDecoder.GetString(1984640448))
			aa.Add(ResourceDecoder.GetString(1984640283))
			aa.Add(ResourceDecoder.GetString(1984642033))
			aa.Add(ResourceDecoder.GetString(1984640366))
			aa.Add(ResourceDecoder.GetString(1984640321))
			aa.Add(ResourceDecoder.GetString(1984640148))
			' New Guid(bytes) reads the first three groups little-endian, so the text compared is
			' the usual GUID form of the on-disk bytes.
			Try : Return aa.Contains(New Guid(TypeGuid).ToString.ToUpper)
			Catch : Return False
			End Try
		End Function
		''' <summary>
		''' A subset of the recognized types: all six keys are also in IsRecognizedPartition's set,
		''' and the range checks run again through that call.
		''' </summary>
		Friend Function IsDataPartition() As Boolean
			Try
				Dim aymule As New HashSet(Of String)
				aymule.Add(ResourceDecoder.GetString(1984641950))
				aymule.Add(ResourceDecoder.GetString(1984641988))
				aymule.Add(ResourceDecoder.GetString(1984641688))
				aymule.Add(ResourceDecoder.GetString(1984641779))
				aymule.Add(ResourceDecoder.GetString(1984641644))
				aymule.Add(ResourceDecoder.GetString(1984641607))
				Return IsRecognizedPartition() AndAlso aymule.Contains(New Guid(TypeGuid).ToString.ToUpper)
			Catch : Return False
			End Try
		End Function
		''' <summary>
		''' EndLba is inclusive, so StartLba 34 and EndLba 2047 give 2014.
		''' </summary>
		Friend Function GetSectorCount() As Int64
			Return EndLba - StartLba + 1
		End Function
		''' <summary>
		''' A recognized type with no case in LookupPartitionType yields String.Empty here.
		''' </summary>
		Friend Function GetTypeGuidText() As String
			Dim a As New Guid(TypeGuid)
			Return PartitionTypes.LookupPartitionType(a)
		End Function
		''' <summary>
		''' With an empty Name the result is just the type text; a Name equal to that text is
		''' returned once; otherwise the name and type text are joined by a separator string.
		''' </summary>
		Friend Function GetDisplayName() As String
			If Name = String.Empty Then Return GetTypeGuidText()
			If Name = GetTypeGuidText() Then Return Name
			Return Name & ResourceDecoder.GetString(1984652278) & GetTypeGuidText()
		End Function
	End Class
End Module
