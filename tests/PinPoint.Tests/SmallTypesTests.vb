Namespace PinPoint.Tests
    ''' <summary>
    ''' The filter tests change the static PacketFilterService.Config and its emergency list, so
    ''' each of them puts both back in Finally; the assembly runs its tests one at a time, so no
    ''' other test sees these values.
    ''' </summary>
    Public Class SmallTypesTests

        ' ── Packet filter, as Main checks each station ──

        Private Shared Function Passes(callsign As String, Optional tocall As String = "APRS", Optional path As String = "WIDE1-1",
                                       Optional comment As String = "", Optional symbolCode As String = ">",
                                       Optional source As Main.dataSource = Main.dataSource.RF, Optional tncNumber As Integer = 1) As Boolean
            ' The symbol table is always "/", so only symbolCode varies. The defaults (W1AW-style
            ' call, tocall APRS, path WIDE1-1, empty comment, ">" symbol, RF on TNC 1) give a
            ' station that meets none of the include criteria below unless a test overrides one
            ' argument.
            Return PacketFilterService.PassesFilter(callsign, tocall, path, comment, "/", symbolCode, source, tncNumber)
        End Function

        <Fact>
        Public Sub PacketFilterIncludeShowsOnlyStationsMatchingAnyCriterion()
            Try
                ' In Include mode the criteria are alternatives, so one match is enough. Callsigns
                ' is a comma list with spaces and mixed case: "K0JCH-*" stands for every SSID,
                ' while "n0call" is one exact call.
                Dim cfg As New PacketFilterConfig With {.Enabled = True, .Mode = FilterMode.Include,
                    .Callsigns = "K0JCH-*, n0call", .Group = "APDR*", .PathKeyword = "qAR", .CommentKeyword = "balloon"}
                cfg.Symbols.Add(New SymbolPair With {.Table = "/", .Code = "_"})
                PacketFilterService.Config = cfg

                Assert.True(Passes("K0JCH-9"))                                  ' callsign wildcard
                Assert.True(Passes("NØCALL"))                                   ' slashed zero, case ignored
                Assert.False(Passes("N0CALL-5"))                                ' no wildcard: exact call only
                Assert.True(Passes("W1AW", tocall:="APDR16"))
                Assert.True(Passes("W1AW", path:="WIDE2-1,qAR,K0JCH"))
                Assert.True(Passes("W1AW", comment:="High altitude Balloon"))
                Assert.True(Passes("W1AW", symbolCode:="_"))
                ' W1AW with every default matches nothing: the call is not listed, APRS is not
                ' APDR*, WIDE1-1 lacks qAR, the comment is empty and ">" is not "_".
                Assert.False(Passes("W1AW"))

                ' A source that is not ticked is left alone; TNC 2 has its own choice.
                cfg.SourceIS = False
                ' The asserts show that TNC 1 stays filtered and TNC 2 is not, so the filter skips
                ' TNC 2. APRS-IS on TNC 0 passes because SourceIS is now False.
                cfg.SetTncSources(True, False)
                Assert.True(Passes("W1AW", source:=Main.dataSource.APRSIS, tncNumber:=0))
                Assert.True(Passes("W1AW", tncNumber:=2))
                Assert.False(Passes("W1AW", tncNumber:=1))

                ' A station in emergency is always shown.
                PacketFilterService.SetStationEmergency("w1aw", True)
                ' The emergency was set as "w1aw" and matched as "W1AW", so its lookup ignores
                ' case.
                Assert.True(Passes("W1AW"))
                PacketFilterService.ClearStationEmergencies()
                ' Once the emergency is cleared the station fails again, so the override, not the
                ' config, made it pass.
                Assert.False(Passes("W1AW"))
            Finally
                PacketFilterService.ClearStationEmergencies()
                PacketFilterService.Config = Nothing
            End Try
        End Sub

        <Fact>
        Public Sub PacketFilterExcludeHidesMatchingStationsAndIsInertWhenOffOrEmpty()
            Try
                PacketFilterService.Config = New PacketFilterConfig With {.Enabled = True, .Mode = FilterMode.Exclude, .Callsigns = "K0JCH-*"}
                Assert.False(Passes("K0JCH-9"))
                Assert.True(Passes("W1AW"))

                ' Config is changed in place rather than replaced, so Enabled is read on every
                ' call.
                PacketFilterService.Config.Enabled = False
                Assert.True(Passes("K0JCH-9"))

                ' An enabled Include filter with no criteria passes every station instead of
                ' hiding all of them.
                PacketFilterService.Config = New PacketFilterConfig With {.Enabled = True, .Mode = FilterMode.Include}
                Assert.True(Passes("W1AW"))
            Finally
                PacketFilterService.Config = Nothing
            End Try
        End Sub

        ' ── Block list, as FindEntry and TryRecordBlock match an entry ──

        <Fact>
        Public Sub BlocklistEntryMatchesOneSsidOrEverySsid()
            Dim allSsids As New BlocklistEntry With {.Callsign = "K0JCH", .IsAllSsids = True}
            Assert.True(BlocklistService.Matches(allSsids, "K0JCH"))
            Assert.True(BlocklistService.Matches(allSsids, "k0jch-7"))
            ' "K0JCHX-7" shows that the base call must match in full, not as a prefix.
            Assert.False(BlocklistService.Matches(allSsids, "K0JCHX-7"))

            Dim oneSsid As New BlocklistEntry With {.Callsign = "K0JCH-7"}
            ' The slashed zero counts as 0 here too, just as in the packet filter.
            Assert.True(BlocklistService.Matches(oneSsid, "KØJCH-7"))
            Assert.False(BlocklistService.Matches(oneSsid, "K0JCH"))
            Assert.False(BlocklistService.Matches(oneSsid, "K0JCH-8"))

            ' A plain entry without SSID also catches -0, which is the same station.
            Assert.True(BlocklistService.Matches(New BlocklistEntry With {.Callsign = "K0JCH"}, "K0JCH-0"))
        End Sub

        ' ── United States test that gates the US-only feeds ──

        <Fact>
        Public Sub UsLocationHelperTellsUsPointsFromOthers()
            ' The points cover the lower states, Alaska, Hawaii, Puerto Rico and Guam, so the test
            ' is more than one box around the mainland.
            Assert.True(UsLocationHelper.IsInUnitedStates(39.74, -104.99))    ' Denver
            Assert.True(UsLocationHelper.IsInUnitedStates(61.22, -149.9))     ' Anchorage
            Assert.True(UsLocationHelper.IsInUnitedStates(21.31, -157.86))    ' Honolulu
            Assert.True(UsLocationHelper.IsInUnitedStates(18.47, -66.11))     ' San Juan
            Assert.True(UsLocationHelper.IsInUnitedStates(13.44, 144.79))     ' Guam
            Assert.False(UsLocationHelper.IsInUnitedStates(51.51, -0.13))     ' London
            Assert.False(UsLocationHelper.IsInUnitedStates(19.43, -99.13))    ' Mexico City
            Assert.False(UsLocationHelper.IsInUnitedStates(-33.87, 151.21))   ' Sydney
            Assert.False(UsLocationHelper.IsInUnitedStates(0, 0))
        End Sub
    End Class
End Namespace
