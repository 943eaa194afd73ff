' Runs a fixed timing sequence inside an NX session. It opens a top-level assembly from the PDM
' database and loads its full structure, then switches the displayed part through several
' sub-assemblies. In some of them it flips named expressions between two values, updates the model
' and saves through the PDM smart-save builder; at the end it saves the top level and closes all
' parts. Each step writes a start timestamp, a duration in seconds from one Stopwatch and an end
' timestamp as "##PLMPerf..." lines to the session log. Main drives the whole sequence, and
' BaugruppenStrukturErmitteln with the recursive DurchsucheBaugruppe loads the component tree of
' whatever part is displayed. Sub-assemblies are looked up among parts already in session, so the
' structure load must come before the first display switch.
Imports NXOpen
Imports NXOpen.PDM

''' <summary>
''' The module keeps no fields of its own; Main and the two helpers share state only through the
''' session's work and display parts.
''' </summary>
Module NXJournal
    ''' <summary>
    ''' Entry point run by NX; args is not read. Steps run strictly top to bottom with no exception
    ''' handling, so a failed lookup, update or save ends the run and the later log entries are
    ''' never written.
    ''' </summary>
    Sub Main(ByVal args() As String)
        ' The session is the single access point for parts, undo marks, the update manager, the
        ' PDM session and the log file used below.
        Dim theSession As NXOpen.Session = NXOpen.Session.GetSession()
        ' All timing output goes to the session log file, so results are read from that log after
        ' the run rather than from a window.
        Dim lw As NXOpen.LogFile = theSession.LogFile 'Variable für das Logfile

        ' Label used inside the top-level log keys; it must name the same item as the database
        ' name on the next line, or the keys describe a part that was not loaded.
        Dim ZusammProduktNr As String = "2240_4XX_003_999/00" 'Name der Hauptbaugruppe
        ' The "@DB/" form addresses the part in the PDM database. The same string opens the
        ' assembly here and finds it again for the final save and close.
        Dim DisplPartName As String = "@DB/2240_4XX_003_999/00" 'Interner Part-Name der Hauptbaugruppe
        ' Both locals are re-read from the session after display changes; the expression lookups
        ' go through workPart, so it must be refreshed before each edit block.
        Dim workPart As NXOpen.Part
        Dim displayPart As NXOpen.Part

        'Timer setzen
        Dim t1 As New Stopwatch()

        'Undo für den Part-Open setzen:
        Dim markId1 As NXOpen.Session.UndoMarkId
        ' The mark is set, renamed and deleted at once, so opening the part leaves no undo point
        ' behind.
        markId1 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "Start")
        theSession.SetUndoMarkName(markId1, "Part open")
        theSession.DeleteUndoMark(markId1, Nothing)

        ' Logfile schreiben -> Zeitstempel LaodTopLevelAssemblyStart
        lw.WriteLine("##PLMPerfTimeStartLoad_" & ZusammProduktNr & ": " & Now.ToString)
        ' Logs the label as the loaded top-level item before the timer starts, so the first
        ' duration covers only the open.
        lw.WriteLine("##PLMPerfLoadTopLevelAP_" & ZusammProduktNr & ": " & ZusammProduktNr)

        ' Timer starten
        t1.Start()

        ' Part öffnen
        theSession.Parts.SetNonmasterSeedPartData(DisplPartName)

        ' OpenBaseDisplay fills this status; it is disposed once the work and display parts have
        ' been read.
        Dim partLoadStatus1 As NXOpen.PartLoadStatus = Nothing
        Dim basePart1 As NXOpen.BasePart
        ' Opens the assembly from the database and makes it the displayed part. The returned base
        ' part is not used; the session's Work and Display are read instead.
        basePart1 = theSession.Parts.OpenBaseDisplay(DisplPartName, partLoadStatus1)

        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display

        partLoadStatus1.Dispose()

        ' LoadTopLevelAssemblyFully
        lw.WriteLine("##PLMPerf1DurationLoadTopLevelAP_" & ZusammProduktNr & ": " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")

        ' Logfile schreiben -> Zeitstempel LaodTopLevelAssemblyEnd
        lw.WriteLine("##PLMPerf1TimeEndLoadTopLevelAP_" & ZusammProduktNr & ": " & Now.ToString)

        ' SelectComponent (load fully)
        lw.WriteLine("##PLMPerf1TimeStartSelectComponentLoadFully_" & ZusammProduktNr & ": " & Now.ToString)
        ' Restart zeroes the elapsed time and starts again, so each duration covers only the work
        ' between its restart and its duration line.
        t1.Restart()
        ' Loads the whole component tree of the displayed assembly; the FindObject calls for the
        ' 990, 980, 160, 100, 200 and 921 parts below depend on those parts being in session.
        BaugruppenStrukturErmitteln()
        ' TotalSeconds.ToString follows the current culture. Under a comma-decimal culture 12.345
        ' s prints as "12,345", and Replace turns it into "12.345", so every duration in the log
        ' uses a dot.
        lw.WriteLine("##PLMPerf1DurationSelectComponentLoadFully_" & ZusammProduktNr & ": " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        ' Each step follows the same order: start timestamp, restart, work, duration, end
        ' timestamp.
        lw.WriteLine("##PLMPerf1TimeEndSelectComponentLoadFully_" & ZusammProduktNr & ": " & Now.ToString)

        ' Change Displayed Part zu Zusammaufbau Produkt (mit Zeitstempel)
        lw.WriteLine("##PLMPerf2TimeStartOpenSubAP1_2240_4XX_003_990/00: " & Now.ToString)
        t1.Restart()
        Dim markId2 As NXOpen.Session.UndoMarkId = 0
        ' An invisible mark named after the display change; it is set before the switch.
        markId2 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Change Displayed Part")

        ' Finds the sub-assembly among the parts in session by its database name; the CType cast
        ' requires the found object to be a Part.
        Dim part990 As NXOpen.Part = CType(theSession.Parts.FindObject("@DB/2240_4XX_003_990/00"), NXOpen.Part)

        Dim partLoadStatus990 As NXOpen.PartLoadStatus = Nothing
        Dim status990 As NXOpen.PartCollection.SdpsStatus = 0
        ' Makes the 990 sub-assembly the displayed part. The same two options are used for every
        ' switch in Main, and part990 with its status variables is reused each time the display
        ' returns to 990.
        status990 = theSession.Parts.SetActiveDisplay(part990, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus990)
        ' This duration covers only the lookup and the display switch, not any editing.
        lw.WriteLine("##PLMPerf2DurationOpenSubAP1_2240_4XX_003_990/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf2TimeEndOpenSubAP1_2240_4XX_003_990/00: " & Now.ToString)

        ' Change Displayed Part zu Zusammaufbau Produkt (mit Zeitstempel)
        lw.WriteLine("##PLMPerf3TimeStartOpenSubAP2_2240_4XX_003_980/00: " & Now.ToString)
        t1.Restart()
        Dim markId3 As NXOpen.Session.UndoMarkId = 0
        markId3 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Change Displayed Part")

        ' Same lookup-and-switch pattern as for 990; part980 is kept for the redisplay and save
        ' near the end.
        Dim part980 As NXOpen.Part = CType(theSession.Parts.FindObject("@DB/2240_4XX_003_980/00"), NXOpen.Part)

        Dim partLoadStatus980 As NXOpen.PartLoadStatus = Nothing
        Dim status980 As NXOpen.PartCollection.SdpsStatus = 0
        status980 = theSession.Parts.SetActiveDisplay(part980, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus980)
        lw.WriteLine("##PLMPerf3DurationOpenSubAP2_2240_4XX_003_980/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf3TimeEndOpenSubAP2_2240_4XX_003_980/00: " & Now.ToString)

        ' Change Displayed Part zu Zusammaufbau Produkt (mit Zeitstempel)
        lw.WriteLine("##PLMPerf4TimeStartOpenSubAP3_2240_4XX_003_160/00: " & Now.ToString)
        t1.Restart()
        Dim markId4 As NXOpen.Session.UndoMarkId = 0
        markId4 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Change Displayed Part")

        ' The 160 part is the first one whose expressions are edited, so its switch is followed by
        ' a refresh of workPart.
        Dim part160 As NXOpen.Part = CType(theSession.Parts.FindObject("@DB/2240_4XX_003_160/00"), NXOpen.Part)

        Dim partLoadStatus160 As NXOpen.PartLoadStatus = Nothing
        Dim status160 As NXOpen.PartCollection.SdpsStatus = 0
        status160 = theSession.Parts.SetActiveDisplay(part160, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus160)

        ' Refreshed so that the expression lookups by name below run against the 160 part that is
        ' now the work part.
        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display
        lw.WriteLine("##PLMPerf4DurationOpenSubAP3_2240_4XX_003_160/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf4TimeEndOpenSubAP3_2240_4XX_003_160/00: " & Now.ToString)
        lw.WriteLine("##PLMPerf5TimeStartEditExpressionScrewsAndLength_2240_4XX_003_160/00: " & Now.ToString)
        ' Times the expression edits together with the model update that follows them.
        t1.Restart()

        ' The modeling preference is switched off before the edits and is not set back later in
        ' Main.
        theSession.Preferences.Modeling.UpdatePending = False

        ' Screw ID adpption:
        '     ALP2_160_ScrewSize M6x1: ls_id = 16002806-0000069
        '     ALP2_160_ScrewSize M5x0.8: ls_id = 16002806-0000045
        ' CounterHoleDiameter depending of screw type
        Dim expression_ALP2_160_ScrewSize As NXOpen.Expression = workPart.Expressions.FindObject("ALP2_160_ScrewSize")
        Dim expression_ALP3_160_ThreadDepth As NXOpen.Expression = workPart.Expressions.FindObject("ALP3_160_ThreadDepth")
        Dim expression_ALP3_160_PilotHoleDepth As NXOpen.Expression = workPart.Expressions.FindObject("ALP3_160_PilotHoleDepth")
        Dim expression_ALP3_160_NoThreadLength As NXOpen.Expression = workPart.Expressions.FindObject("ALP3_160_NoThreadLength")
        Dim expression_ALP3_160_ScrewID As NXOpen.Expression = workPart.Expressions.FindObject("ALP3_160_ScrewID")
        Dim expression_ALP3_160_CounterDiameter As NXOpen.Expression = workPart.Expressions.FindObject("ALP3_160_CounterDiameter")
        Dim expression_ALP3_160_CounterHoleDiameter As NXOpen.Expression = workPart.Expressions.FindObject("ALP3_160_CounterHoleDiameter")
        ' These FindObject calls resolve names in the current work part, so each name must exist
        ' in the 160 part. The millimetre unit found here is also reused unchanged for the length
        ' edits in the 100, 200 and 921 parts.
        Dim unit1 As NXOpen.Unit = workPart.UnitCollection.FindObject("MilliMeter")

        ' Toggles between two screw setups. If the text is exactly M6 x 1.0 in quotes, all seven
        ' values switch to the M5 set: depths 11 and 14, no-thread length 2.4, counter diameters
        ' 10 and 5.5. Any other text, including M5 x 0.8 or an unexpected value, selects the M6
        ' set: 13, 17, 3, 11.5 and 6.5. From either known state, two runs restore the start.
        If expression_ALP2_160_ScrewSize.RightHandSide = """M6 x 1.0""" Then
            ' String expressions take their value with the surrounding double quotes; the doubled
            ' quotes in the literal produce the same quoted form that the comparison above checks.
            workPart.Expressions.EditExpression(expression_ALP2_160_ScrewSize, """M5 x 0.8""")
            ' Numeric values are passed as text together with the millimetre unit object.
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_ThreadDepth, unit1, "11")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_PilotHoleDepth, unit1, "14")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_NoThreadLength, unit1, "2.4")
            ' The screw ID is a string expression and is written with quotes, like the screw size.
            workPart.Expressions.EditExpression(expression_ALP3_160_ScrewID, """16002806-0000045""")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_CounterDiameter, unit1, "10")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_CounterHoleDiameter, unit1, "5.5")
        Else
            workPart.Expressions.EditExpression(expression_ALP2_160_ScrewSize, """M6 x 1.0""")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_ThreadDepth, unit1, "13")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_PilotHoleDepth, unit1, "17")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_NoThreadLength, unit1, "3")
            workPart.Expressions.EditExpression(expression_ALP3_160_ScrewID, """16002806-0000069""")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_CounterDiameter, unit1, "11.5")
            workPart.Expressions.EditExpressionWithUnits(expression_ALP3_160_CounterHoleDiameter, unit1, "6.5")
        End If

        ' Change ALP1_160_ScrewPos_X1 from 130 to 135 or from 135 to 130
        Dim expression_ALP1_160_ScrewPos_X1 As NXOpen.Expression = workPart.Expressions.FindObject("ALP1_160_ScrewPos_X1")

        ' The comparison is on exact text: "130" becomes 135, and anything else, including "135",
        ' "130.0" or a formula, becomes 130.
        If expression_ALP1_160_ScrewPos_X1.RightHandSide = "130" Then
            workPart.Expressions.EditExpressionWithUnits(expression_ALP1_160_ScrewPos_X1, unit1, "135")
        Else
            workPart.Expressions.EditExpressionWithUnits(expression_ALP1_160_ScrewPos_X1, unit1, "130")
        End If

        'Undo für den Update-Prozess setzen (MakeUpToDate):
        Dim markId5 As NXOpen.Session.UndoMarkId
        ' Visible mark that the following MakeUpToDate call records its changes against.
        markId5 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "Make Up to Date")
        ' With interpart delay off, changes propagate to dependent parts in this update instead of
        ' waiting.
        theSession.UpdateManager.InterpartDelay = False
        ' Lists all eight edited expressions, so every changed value is included in the update
        ' that follows.
        theSession.UpdateManager.MakeUpToDate({expression_ALP2_160_ScrewSize, expression_ALP3_160_PilotHoleDepth, expression_ALP3_160_ThreadDepth, expression_ALP3_160_NoThreadLength, expression_ALP3_160_ScrewID, expression_ALP3_160_CounterDiameter, expression_ALP3_160_CounterHoleDiameter, expression_ALP1_160_ScrewPos_X1}, markId5)

        'Undo für den Update-Prozess setzen (NX-update):
        Dim markId6 As NXOpen.Session.UndoMarkId
        ' Separate visible mark for the update pass itself.
        markId6 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "NX update")

        Dim nErrs1 As Integer
        ' DoUpdate runs the pending update and returns the number of update errors.
        nErrs1 = theSession.UpdateManager.DoUpdate(markId6)
        ' Both marks are removed after the update, so the edits and the update leave no undo
        ' points of their own.
        theSession.DeleteUndoMark(markId6, "NX update")
        theSession.DeleteUndoMark(markId5, Nothing)

        lw.WriteLine("##PLMPerf5DurationEditExpressionScrewsAndLength_2240_4XX_003_160/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf5TimeEndEditExpressionScrewsAndLength_2240_4XX_003_160/00: " & Now.ToString)
        ' The save is timed separately from the edit and update step.
        lw.WriteLine("##PLMPerf6TimeStartSave_2240_4XX_003_160: " & Now.ToString)
        t1.Restart()

        Dim markId7 As NXOpen.Session.UndoMarkId = 0
        markId7 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Save")

        Dim smartSaveContext1 As SmartSaveContext = Nothing
        ' The DisplayPart save type makes the save cover the displayed part, here the 160 part.
        ' Each later save builds a fresh context and builder the same way.
        smartSaveContext1 = theSession.PdmSession.CreateSmartSaveContext(PDM.SmartSaveBuilder.SaveType.DisplayPart)

        Dim smartSaveBuilder1 As SmartSaveBuilder = Nothing
        smartSaveBuilder1 = theSession.PdmSession.CreateSmartSaveBuilderWithContext(smartSaveContext1)

        ' Starts as an empty array (upper bound -1) and is filled with the objects the builder
        ' intends to save.
        Dim smartSaveObject1(-1) As PDM.SmartSaveObject
        smartSaveBuilder1.GetSmartSaveObjects(smartSaveObject1)
        ' Validation runs on the collected objects before Commit.
        smartSaveBuilder1.ValidateSmartSaveObjects()

        Dim errorMessageHandler1 As ErrorMessageHandler = Nothing
        ' An error handler is requested with True both before and after Commit.
        errorMessageHandler1 = smartSaveBuilder1.GetErrorMessageHandler(True)

        Dim nXObject1 As NXOpen.NXObject = Nothing
        ' Commit performs the save to the database; it dominates the measured save duration.
        nXObject1 = smartSaveBuilder1.Commit()

        Dim errorMessageHandler2 As ErrorMessageHandler = Nothing
        errorMessageHandler2 = smartSaveBuilder1.GetErrorMessageHandler(True)

        lw.WriteLine("##PLMPerf6DurationSave_2240_4XX_003_160: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf6TimeEndSave_2240_4XX_003_160: " & Now.ToString)

        ' Change Displayed Part zu Unterhalbgruppe (OSP 'gate' Scharnier) (mit Zeitstempel)
        lw.WriteLine("##PLMPerf7TimeStartOpenSubAP4_2240_4XX_003_100/00: " & Now.ToString)
        t1.Restart()

        ' The display switches straight from the 160 part to the 100 part; the 100 part must
        ' already be in session from the structure load.
        Dim part100 As NXOpen.Part = CType(theSession.Parts.FindObject("@DB/2240_4XX_003_100/00"), NXOpen.Part)
        Dim partLoadStatus100 As NXOpen.PartLoadStatus = Nothing
        Dim status100 As NXOpen.PartCollection.SdpsStatus = 0
        status100 = theSession.Parts.SetActiveDisplay(part100, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus100)

        ' Refreshed so that the lookups of G_dim and CapturedNeck run against the 100 part.
        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display
        lw.WriteLine("##PLMPerf7DurationOpenSubAP4_2240_4XX_003_100/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf7TimeEndOpenSubAP4_2240_4XX_003_100/00: " & Now.ToString)
        lw.WriteLine("##PLMPerf8TimeStartEditExpressionGdimAndCaptNeck_2240_4XX_003_100/00: " & Now.ToString)
        t1.Restart()

        Dim expression_ALP2_100_G_dim As NXOpen.Expression = workPart.Expressions.FindObject("ALP2_100_G_dim")
        Dim expression_ALP2_100_CapturedNeck As NXOpen.Expression = workPart.Expressions.FindObject("ALP2_100_CapturedNeck")

        ' Exact text "1.9" becomes 1.7; any other text, including "1.70", becomes 1.9.
        If expression_ALP2_100_G_dim.RightHandSide = "1.9" Then
            workPart.Expressions.EditExpressionWithUnits(expression_ALP2_100_G_dim, unit1, "1.7")
        Else
            workPart.Expressions.EditExpressionWithUnits(expression_ALP2_100_G_dim, unit1, "1.9")
        End If

        ' String toggle with quotes: No becomes Yes, and anything else, including Yes, becomes No.
        If expression_ALP2_100_CapturedNeck.RightHandSide = """No""" Then
            workPart.Expressions.EditExpression(expression_ALP2_100_CapturedNeck, """Yes""")
        Else
            workPart.Expressions.EditExpression(expression_ALP2_100_CapturedNeck, """No""")
        End If

        'Undo für den Update-Prozess setzen (MakeUpToDate):
        Dim markId11 As NXOpen.Session.UndoMarkId
        markId11 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "Make Up to Date")
        ' Only the two edited expressions are handed to MakeUpToDate.
        theSession.UpdateManager.MakeUpToDate({expression_ALP2_100_G_dim, expression_ALP2_100_CapturedNeck}, markId11)
        'Undo für den Update-Prozess setzen (NX-update):
        Dim markId12 As NXOpen.Session.UndoMarkId
        markId12 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "NX update")
        Dim nErrs2 As Integer
        ' Runs the update and returns its error count.
        nErrs2 = theSession.UpdateManager.DoUpdate(markId11)
        theSession.DeleteUndoMark(markId12, "NX update")

        lw.WriteLine("##PLMPerf8DurationEditExpressionGdimAndCaptNeck_2240_4XX_003_100/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf8TimeEndEditExpressionGdimAndCaptNeck_2240_4XX_003_100/00: " & Now.ToString)

        lw.WriteLine("##PLMPerf9TimeStartSave_2240_4XX_003_100: " & Now.ToString)
        t1.Restart()

        Dim markId13 As NXOpen.Session.UndoMarkId = 0
        markId13 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Save")

        Dim smartSaveContext2 As SmartSaveContext = Nothing
        ' Saves the displayed 100 part with a new context and builder, following the same steps as
        ' the 160 save.
        smartSaveContext2 = theSession.PdmSession.CreateSmartSaveContext(PDM.SmartSaveBuilder.SaveType.DisplayPart)

        Dim smartSaveBuilder2 As SmartSaveBuilder = Nothing
        smartSaveBuilder2 = theSession.PdmSession.CreateSmartSaveBuilderWithContext(smartSaveContext2)

        Dim smartSaveObject2(-1) As PDM.SmartSaveObject
        smartSaveBuilder2.GetSmartSaveObjects(smartSaveObject2)
        smartSaveBuilder2.ValidateSmartSaveObjects()

        Dim errorMessageHandler3 As ErrorMessageHandler = Nothing
        errorMessageHandler3 = smartSaveBuilder2.GetErrorMessageHandler(True)

        Dim nXObject2 As NXOpen.NXObject = Nothing
        nXObject2 = smartSaveBuilder2.Commit()
        Dim errorMessageHandler4 As ErrorMessageHandler = Nothing
        errorMessageHandler4 = smartSaveBuilder2.GetErrorMessageHandler(True)

        lw.WriteLine("##PLMPerf9DurationSave_2240_4XX_003_100: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf9TimeEndSave_2240_4XX_003_100: " & Now.ToString)

        ' Change Displayed Part zu Unterhalbgruppe (Riegel) (mit Zeitstempel)
        lw.WriteLine("##PLMPerf10TimeStartOpenSubAP5_2240_4XX_003_200/00: " & Now.ToString)
        t1.Restart()

        ' The 990 subassembly is shown first and then 200, so the time for both switches counts
        ' toward the PLMPerf10 entry.
        status990 = theSession.Parts.SetActiveDisplay(part990, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus990)

        ' The 200 part is looked up after the display has been set back to 990.
        Dim part200 As NXOpen.Part = CType(theSession.Parts.FindObject("@DB/2240_4XX_003_200/00"), NXOpen.Part)
        Dim partLoadStatus200 As NXOpen.PartLoadStatus = Nothing
        Dim status200 As NXOpen.PartCollection.SdpsStatus = 0
        status200 = theSession.Parts.SetActiveDisplay(part200, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus200)

        ' Refreshed so that the Size_52 lookup runs against the 200 part.
        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display
        lw.WriteLine("##PLMPerf10DurationOpenSubAP5_2240_4XX_003_200/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf10TimeEndOpenSubAP5_2240_4XX_003_200/00: " & Now.ToString)
        lw.WriteLine("##PLMPerf11TimeStartEditExpressionSize_52_2240_4XX_003_200/00: " & Now.ToString)
        t1.Restart()

        Dim expression_Size_52 As NXOpen.Expression = workPart.Expressions.FindObject("Size_52")

        ' Exact text "12" becomes 16 and anything else becomes 12. The Else on the same line is
        ' VB's single-line form of the same If block.
        If expression_Size_52.RightHandSide = "12" Then
            workPart.Expressions.EditExpressionWithUnits(expression_Size_52, unit1, "16")
        Else workPart.Expressions.EditExpressionWithUnits(expression_Size_52, unit1, "12")
        End If

        'Undo für den Update-Prozess setzen (MakeUpToDate):
        Dim markId14 As NXOpen.Session.UndoMarkId
        markId14 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "Make Up to Date")
        ' Only Size_52 is queued for the update.
        theSession.UpdateManager.MakeUpToDate({expression_Size_52}, markId14)
        'Undo für den Update-Prozess setzen (NX-update):
        Dim markId15 As NXOpen.Session.UndoMarkId
        markId15 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "NX update")
        Dim nErrs3 As Integer
        nErrs3 = theSession.UpdateManager.DoUpdate(markId14)
        theSession.DeleteUndoMark(markId15, "NX update")

        lw.WriteLine("##PLMPerf11DurationEditExpressionSize_52_2240_4XX_003_200/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf11TimeEndEditExpressionSize_52_2240_4XX_003_200/00: " & Now.ToString)
        lw.WriteLine("##PLMPerf12TimeStartSave_2240_4XX_003_200: " & Now.ToString)
        t1.Restart()

        Dim markId16 As NXOpen.Session.UndoMarkId = 0
        markId16 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Save")

        Dim smartSaveContext3 As SmartSaveContext = Nothing
        ' Saves the displayed 200 part.
        smartSaveContext3 = theSession.PdmSession.CreateSmartSaveContext(PDM.SmartSaveBuilder.SaveType.DisplayPart)

        Dim smartSaveBuilder3 As SmartSaveBuilder = Nothing
        smartSaveBuilder3 = theSession.PdmSession.CreateSmartSaveBuilderWithContext(smartSaveContext3)

        Dim smartSaveObject3(-1) As PDM.SmartSaveObject
        smartSaveBuilder3.GetSmartSaveObjects(smartSaveObject3)
        smartSaveBuilder3.ValidateSmartSaveObjects()

        Dim errorMessageHandler5 As ErrorMessageHandler = Nothing
        errorMessageHandler5 = smartSaveBuilder3.GetErrorMessageHandler(True)

        Dim nXObject3 As NXOpen.NXObject = Nothing
        nXObject3 = smartSaveBuilder3.Commit()
        Dim errorMessageHandler6 As ErrorMessageHandler = Nothing
        errorMessageHandler6 = smartSaveBuilder3.GetErrorMessageHandler(True)

        lw.WriteLine("##PLMPerf12DurationSave_2240_4XX_003_200: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf12TimeEndSave_2240_4XX_003_200: " & Now.ToString)

        ' Change Displayed Part zu Unterhalbgruppe (Front Door) (mit Zeitstempel)
        lw.WriteLine("##PLMPerf13TimeStartOpenSubAP7_2240_4XX_003_921/00: " & Now.ToString)
        t1.Restart()
        status990 = theSession.Parts.SetActiveDisplay(part990, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus990)

        ' The display has just been set back to 990 before 921 is displayed.
        Dim part921 As NXOpen.Part = CType(theSession.Parts.FindObject("@DB/2240_4XX_003_921/00"), NXOpen.Part)
        Dim partLoadStatus921 As NXOpen.PartLoadStatus = Nothing
        Dim status921 As NXOpen.PartCollection.SdpsStatus = 0
        ' Switches from 990 to the 921 part, so the duration for this step covers two display
        ' changes.
        status921 = theSession.Parts.SetActiveDisplay(part921, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus921)

        ' Refreshed so that the WeldShapeBase_F lookup runs against the 921 part.
        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display
        lw.WriteLine("##PLMPerf13DurationOpenSubAP7_2240_4XX_003_921/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf13TimeEndOpenSubAP7_2240_4XX_003_921/00: " & Now.ToString)
        lw.WriteLine("##PLMPerf14TimeStartEditExpressionWeldShapeBase_F_2240_4XX_003_921/00: " & Now.ToString)
        t1.Restart()

        Dim expression_ALP2_921_WeldShapeBase_F As NXOpen.Expression = workPart.Expressions.FindObject("ALP2_921_WeldShapeBase_F")

        ' The match needs the exact four-decimal text. "2.25" would not match and would be set to
        ' 2.2500, and only "2.2500" switches to 2.2000.
        If expression_ALP2_921_WeldShapeBase_F.RightHandSide = "2.2500" Then
            workPart.Expressions.EditExpressionWithUnits(expression_ALP2_921_WeldShapeBase_F, unit1, "2.2000")
        Else workPart.Expressions.EditExpressionWithUnits(expression_ALP2_921_WeldShapeBase_F, unit1, "2.2500")
        End If

        'Undo für den Update-Prozess setzen (MakeUpToDate):
        Dim markId18 As NXOpen.Session.UndoMarkId
        markId18 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "Make Up to Date")
        ' Only the weld expression is queued for the update.
        theSession.UpdateManager.MakeUpToDate({expression_ALP2_921_WeldShapeBase_F}, markId18)
        'Undo für den Update-Prozess setzen (NX-update):
        Dim markId19 As NXOpen.Session.UndoMarkId
        markId19 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Visible, "NX update")
        Dim nErrs4 As Integer
        nErrs4 = theSession.UpdateManager.DoUpdate(markId18)
        theSession.DeleteUndoMark(markId19, "NX update")

        lw.WriteLine("##PLMPerf14DurationEditExpressionWeldShapeBase_F_2240_4XX_003_921/00: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf14TimeEndEditExpressionWeldShapeBase_F_2240_4XX_003_921/00: " & Now.ToString)

        lw.WriteLine("##PLMPerf15TimeStartSave_2240_4XX_003_921: " & Now.ToString)
        t1.Restart()

        Dim markId20 As NXOpen.Session.UndoMarkId = 0
        markId20 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Save")

        Dim smartSaveContext4 As SmartSaveContext = Nothing
        ' Saves the displayed 921 part.
        smartSaveContext4 = theSession.PdmSession.CreateSmartSaveContext(PDM.SmartSaveBuilder.SaveType.DisplayPart)

        Dim smartSaveBuilder4 As SmartSaveBuilder = Nothing
        smartSaveBuilder4 = theSession.PdmSession.CreateSmartSaveBuilderWithContext(smartSaveContext4)

        Dim smartSaveObject4(-1) As PDM.SmartSaveObject
        smartSaveBuilder4.GetSmartSaveObjects(smartSaveObject4)
        smartSaveBuilder4.ValidateSmartSaveObjects()

        Dim errorMessageHandler7 As ErrorMessageHandler = Nothing
        errorMessageHandler7 = smartSaveBuilder4.GetErrorMessageHandler(True)

        Dim nXObject4 As NXOpen.NXObject = Nothing
        nXObject4 = smartSaveBuilder4.Commit()
        Dim errorMessageHandler8 As ErrorMessageHandler = Nothing
        errorMessageHandler8 = smartSaveBuilder4.GetErrorMessageHandler(True)

        ' Cleared after the save; both locals are re-read after the next display switch.
        workPart = Nothing
        displayPart = Nothing

        lw.WriteLine("##PLMPerf15DurationSave_2240_4XX_003_921: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf15TimeEndSave_2240_4XX_003_921: " & Now.ToString)

        ' Change Displayed Part zu Zusammaufbau Produkt (mit Zeitstempel)
        lw.WriteLine("##PLMPerf16TimeStartSwitchAndUpdate_2240_4XX_003_980: " & Now.ToString)
        t1.Restart()

        ' Redisplays 980 with the part and load status from its first switch.
        status980 = theSession.Parts.SetActiveDisplay(part980, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus980)

        ' Refreshed before the structure walk, which reads the session's work and display parts
        ' itself.
        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display

        ' SelectComponent (load fully)
        BaugruppenStrukturErmitteln()

        ' This duration includes both the redisplay of 980 and the full structure load under it.
        lw.WriteLine("##PLMPerf16DurationSwitchAndUpdate_2240_4XX_003_980: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf16TimeEndSwitchAndUpdate_2240_4XX_003_980: " & Now.ToString)

        ' Save von Zusammaufbau Produkt (mit Zeitstempel)
        lw.WriteLine("##PLMPerf17TimeStartSave_2240_4XX_003_980: " & Now.ToString)
        t1.Restart()

        Dim markId22 As NXOpen.Session.UndoMarkId = 0
        markId22 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Save")

        Dim smartSaveContext5 As SmartSaveContext = Nothing
        ' Saves the displayed 980 part after its structure has been fully loaded.
        smartSaveContext5 = theSession.PdmSession.CreateSmartSaveContext(PDM.SmartSaveBuilder.SaveType.DisplayPart)

        Dim smartSaveBuilder5 As SmartSaveBuilder = Nothing
        smartSaveBuilder5 = theSession.PdmSession.CreateSmartSaveBuilderWithContext(smartSaveContext5)

        Dim smartSaveObject5(-1) As PDM.SmartSaveObject
        smartSaveBuilder5.GetSmartSaveObjects(smartSaveObject5)
        smartSaveBuilder5.ValidateSmartSaveObjects()

        Dim errorMessageHandler9 As ErrorMessageHandler = Nothing
        errorMessageHandler9 = smartSaveBuilder5.GetErrorMessageHandler(True)

        Dim nXObject5 As NXOpen.NXObject = Nothing
        nXObject5 = smartSaveBuilder5.Commit()

        Dim errorMessageHandler10 As ErrorMessageHandler = Nothing
        errorMessageHandler10 = smartSaveBuilder5.GetErrorMessageHandler(True)

        workPart = Nothing
        displayPart = Nothing

        lw.WriteLine("##PLMPerf17DurationSave_2240_4XX_003_980: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf17TimeEndSave_2240_4XX_003_980: " & Now.ToString)

        ' Change Displayed Part zu Zusammaufbau Produkt (mit Zeitstempel)
        lw.WriteLine("##PLMPerf16TimeStartSwitchAndUpdate_2240_4XX_003_990: " & Now.ToString)
        t1.Restart()

        ' Returns the display to 990 with the part and status variables kept from its first
        ' switch.
        status990 = theSession.Parts.SetActiveDisplay(part990, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus990)

        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display

        ' SelectComponent (load fully)
        BaugruppenStrukturErmitteln()

        ' Covers the redisplay of 990 and the reload of its structure.
        lw.WriteLine("##PLMPerf16DurationSwitchAndUpdate_2240_4XX_003_990: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf16TimeEndSwitchAndUpdate_2240_4XX_003_990: " & Now.ToString)

        ' Save von Zusammaufbau Produkt (mit Zeitstempel)
        lw.WriteLine("##PLMPerf17TimeStartSave_2240_4XX_003_990: " & Now.ToString)
        t1.Restart()

        Dim markId25 As NXOpen.Session.UndoMarkId = 0
        markId25 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Save")

        Dim smartSaveContext6 As SmartSaveContext = Nothing
        ' Saves the displayed 990 part.
        smartSaveContext6 = theSession.PdmSession.CreateSmartSaveContext(PDM.SmartSaveBuilder.SaveType.DisplayPart)

        Dim smartSaveBuilder6 As SmartSaveBuilder = Nothing
        smartSaveBuilder6 = theSession.PdmSession.CreateSmartSaveBuilderWithContext(smartSaveContext6)

        Dim smartSaveObject6(-1) As PDM.SmartSaveObject
        smartSaveBuilder6.GetSmartSaveObjects(smartSaveObject6)
        smartSaveBuilder6.ValidateSmartSaveObjects()

        Dim errorMessageHandler11 As ErrorMessageHandler = Nothing
        errorMessageHandler11 = smartSaveBuilder6.GetErrorMessageHandler(True)

        Dim nXObject6 As NXOpen.NXObject = Nothing
        nXObject6 = smartSaveBuilder6.Commit()

        Dim errorMessageHandler12 As ErrorMessageHandler = Nothing
        errorMessageHandler12 = smartSaveBuilder6.GetErrorMessageHandler(True)

        workPart = Nothing
        displayPart = Nothing

        lw.WriteLine("##PLMPerf17DurationSave_2240_4XX_003_990: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf17TimeEndSave_2240_4XX_003_990: " & Now.ToString)

        ' Save & Close Top-level assembly (mit Zeitstempel)
        lw.WriteLine("##PLMPerf18TimeStartSaveCloseAllParts: " & Now.ToString)
        t1.Restart()

        ' The top-level part has stayed in session since the opening, so it is found again by the
        ' same database name.
        Dim part999 As NXOpen.Part = CType(theSession.Parts.FindObject(DisplPartName), NXOpen.Part)
        Dim partLoadStatus999 As NXOpen.PartLoadStatus = Nothing
        Dim status999 As NXOpen.PartCollection.SdpsStatus = 0
        ' Makes the top level the displayed part again, so the DisplayPart save below covers it.
        status999 = theSession.Parts.SetActiveDisplay(part999, NXOpen.DisplayPartOption.AllowAdditional, NXOpen.PartDisplayPartWorkPartOption.UseLast, partLoadStatus999)


        'Das Werk-Teil und das Anzeige-Teil abrufen:
        workPart = theSession.Parts.Work
        displayPart = theSession.Parts.Display

        Dim markId31 As NXOpen.Session.UndoMarkId = 0
        markId31 = theSession.SetUndoMark(NXOpen.Session.MarkVisibility.Invisible, "Save")

        Dim smartSaveContext9 As SmartSaveContext = Nothing
        ' Final save of the top-level assembly, built the same way as the earlier saves.
        smartSaveContext9 = theSession.PdmSession.CreateSmartSaveContext(PDM.SmartSaveBuilder.SaveType.DisplayPart)

        Dim smartSaveBuilder9 As SmartSaveBuilder = Nothing
        smartSaveBuilder9 = theSession.PdmSession.CreateSmartSaveBuilderWithContext(smartSaveContext9)

        Dim smartSaveObject9(-1) As PDM.SmartSaveObject
        smartSaveBuilder9.GetSmartSaveObjects(smartSaveObject9)
        smartSaveBuilder9.ValidateSmartSaveObjects()

        Dim errorMessageHandler17 As ErrorMessageHandler = Nothing
        errorMessageHandler17 = smartSaveBuilder9.GetErrorMessageHandler(True)

        Dim nXObject9 As NXOpen.NXObject = Nothing
        nXObject9 = smartSaveBuilder9.Commit()

        Dim errorMessageHandler18 As ErrorMessageHandler = Nothing
        errorMessageHandler18 = smartSaveBuilder9.GetErrorMessageHandler(True)

        ' The builder and its context are released before the application switch and the close.
        smartSaveBuilder9.Destroy()
        smartSaveContext9.Dispose()
        ' Switches to the no-part application state before all parts are closed.
        theSession.ApplicationSwitchImmediate("UG_APP_NOPART")

        theSession.ApplicationSwitchImmediate("UG_APP_NOPART")

        ' CloseModified closes every part in the session, including modified ones. The saves above
        ' run first, so each edited part has been committed before it is closed.
        theSession.Parts.CloseAll(NXOpen.BasePart.CloseModified.CloseModified, Nothing)

        workPart = Nothing
        displayPart = Nothing

        ' The last duration covers the top-level redisplay, its save, the application switch and
        ' closing all parts.
        lw.WriteLine("##PLMPerf18DurationSaveCloseAllParts: " + t1.Elapsed.TotalSeconds.ToString.Replace(",", ".") & " sec")
        lw.WriteLine("##PLMPerf18TimeEndSaveCloseAllParts: " & Now.ToString)

    End Sub

    ''' <summary>
    ''' Loads the full structure of the part displayed at call time. It reads the root component,
    ''' fully loads that component's owning part, walks all children recursively to open them, and
    ''' then re-displays the owning part. Main calls it after the initial open and after the
    ''' redisplays of 980 and 990.
    ''' </summary>
    Private Sub BaugruppenStrukturErmitteln()
        Dim theSession As NXOpen.Session = NXOpen.Session.GetSession()
        Dim workPart As NXOpen.Part = theSession.Parts.Work
        ' These locals are read from the session, but the steps below reach the display part
        ' through theSession.Parts.Display directly.
        Dim displayPart As NXOpen.Part = theSession.Parts.Display
        Dim aktuelleKomponente As NXOpen.Assemblies.Component

        ' Bestimme die Struktur inkl. Root-Komponente aus dem geladenem Part 
        aktuelleKomponente = theSession.Parts.Display.ComponentAssembly.RootComponent
        ' RootComponent is Nothing when the displayed part has no assembly structure; then nothing
        ' is loaded and the display is left as it is.
        If Not aktuelleKomponente Is Nothing Then
            ' Stelle sicher, dass die Komponenten auch wirklich geladen sind.
            Dim status As NXOpen.PartLoadStatus = Nothing
            ' The owning part of the root component is fully loaded before GetChildren is read, so
            ' the walk sees its complete component list.
            aktuelleKomponente.OwningPart.LoadThisPartFully()

            ' Abfrage der untergeordneten Komponenten
            DurchsucheBaugruppe(aktuelleKomponente)

            ' Die Root-Aktive Baugruppenkomponenten steht in dem aktuellen Display (Anzeige) als Work Part. Dies wird aber so nicht im Logfile notiert.
            Dim setActivePartStatus As NXOpen.PartCollection.SdpsStatus =
            theSession.Parts.SetActiveDisplay(aktuelleKomponente.OwningPart,
                                              NXOpen.DisplayPartOption.AllowAdditional,
                                              NXOpen.PartDisplayPartWorkPartOption.UseLast,
                                              status)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk. For each child whose prototype is a Part, it first recurses into that
    ''' child's subtree and then opens components at the current level through the work part's
    ''' assembly, so deeper levels are opened before shallower ones. A component without children
    ''' ends the recursion.
    ''' </summary>
    Private Sub DurchsucheBaugruppe(ByRef AktuelleKomponente As NXOpen.Assemblies.Component)
        Dim theSession As NXOpen.Session = NXOpen.Session.GetSession()
        ' Read once per call; every OpenComponents call at this level goes through the current
        ' work part's component assembly.
        Dim workPart As NXOpen.Part = theSession.Parts.Work
        ' Alle direkt untergeordneten Komponenten des aktuellen Bauteils abfragen
        Dim Kindkomponenten() As NXOpen.Assemblies.Component = AktuelleKomponente.GetChildren()

        ' Abfrage, ob die Anzahl der untergeordneten Komponenten grösser als NULL ist.
        If Kindkomponenten.Length > 0 Then
            ' Sind weitere Komponenten enthalten, dann kann die Analyse wiederholt
            ' aufgerufen werden.
            Dim i As Integer
            ' Only children whose prototype's runtime type is exactly NXOpen.Part are walked and
            ' opened; others are skipped.
            For i = 0 To Kindkomponenten.Length - 1
                'Abfragen, ob es sich um ein Teil handelt und es sicher vorhanden ist 
                If GetType(NXOpen.Part) Is Kindkomponenten(i).Prototype.GetType Then
                    ' Abfrage durch Rekursion
                    DurchsucheBaugruppe(Kindkomponenten(i))
                    ' Komponenten im Work Part öffnen
                    Dim status() As NXOpen.Assemblies.ComponentAssembly.OpenComponentStatus = Nothing
                    Dim load_Status As NXOpen.PartLoadStatus
                    ' ComponentOnly opens just the listed components and not their substructure,
                    ' which the recursion handles. The whole sibling array is passed on each call:
                    ' with three Part children, OpenComponents receives the same array three
                    ' times, each after that child's subtree has been walked.
                    load_Status = workPart.ComponentAssembly.OpenComponents(
                                    NXOpen.Assemblies.ComponentAssembly.OpenOption.ComponentOnly, Kindkomponenten, status)
                End If
            Next
        End If
    End Sub

End Module
