' Turns a special OCP tag name into text for one station, matching the name without regard to
' case. Exact names read show, user, presenter, station, controller or settings data, or the
' current time. Other names are routed by their first three letters (GMT, NOW, NEX): the rest of
' the name is used as a date format string. Names matching nothing return the resource's
' unknown-tag text. Only user, presenter and show results then have chevron text removed.
Imports GaldeLio.MyriadMediaEngineCore6

Namespace Formats

    Public Class OcpSpecial
        ''' <summary>
        ''' Returns the value of a special OCP data name such as LASTSOCIALPOST
        ''' Returns the unknown tag text if an unknown elementname is passed
        ''' </summary>
        ''' <param name="elementname">Case invariant field name such as LASTSOCIALPOST, SERVICENAME, USERFULLNAME, SHOWREFERENCE, etc</param>
        ''' <returns>Text value</returns>
        Public Shared Function GetSpecialElementByName(ByVal station As OCP.OCPStation, elementname As String) As String

            ' Set only for the user, presenter and show cases, so only those get chevron stripping
            ' at the end. Station, social, time and unknown-tag results are returned unchanged.
            Dim known As Boolean
            Dim returnvalue As String = ""

            Select Case UCase(elementname)

                Case "USERFULLNAME"
                    returnvalue = station.ShowInfo.UserFullName
                    known = True

                Case "USERLOGINNAME"
                    returnvalue = station.ShowInfo.UserLoginName
                    known = True

                Case "PRESENTERS"
                    returnvalue = station.ShowPresentersNames
                    known = True

                Case "PRESENTERFULLNAME"
                    ' The null-conditionals give "" when there is no presenter list, or when the
                    ' list is empty.
                    returnvalue = If(station.ShowPresenters?.FirstOrDefault?.Name, "")
                    known = True

                Case "PRESENTERLOGINNAME", "PRESENTERREFERENCE"
                    ' This case has no "" fallback, so it yields Nothing when the list is missing
                    ' or empty.
                    returnvalue = station.ShowPresenters?.FirstOrDefault?.LoginName
                    known = True

                Case "SHOWREFERENCE", "CLOCKREFERENCE"
                    returnvalue = station.ShowInfo.Reference
                    known = True

                Case "SHOWNAME", "CLOCKNAME"
                    returnvalue = station.ShowInfo.ShowName
                    known = True

                Case "SHOWTITLE", "CLOCKTITLE"
                    ' VB string comparison treats Nothing as "", so a blank or missing title falls
                    ' back to the show name.
                    returnvalue = If(station.ShowInfo.ShowTitle > "", station.ShowInfo.ShowTitle, station.ShowInfo.ShowName)
                    known = True

                Case "LASTSOCIALREFERENCE"
                    returnvalue = station.LastSocialReference

                Case "LASTSOCIALPOST"
                    ' Both flags are checked in turn. When both are set, the Bluesky post wins
                    ' because it is assigned last. When neither is set, the result stays "".
                    If station.IsFacebookPostingOk Then
                        returnvalue = station.LastFacebookPost
                    End If
                    If station.IsBlueskyPostingOk Then
                        returnvalue = station.LastBlueskyPost
                    End If

                Case "SERVICENAME"
                    returnvalue = station.StationInfo.StationName

                Case "NOPICTUREFILENAME"
                    returnvalue = station.Settings.MissingImageFilename

                Case "CURRENTDATETIME"
                    Dim currentTime As Date = Now
                    returnvalue = currentTime.ToString("G")

                Case "CURRENTDATETIMEXML"
                    ' The time of day is rounded up to a whole second before being added back to
                    ' today's date, then written with the "o" pattern.
                    returnvalue = Xml.XmlConvert.ToString(Now.Date + ModGeneral.RoundUpToSecond(Now.TimeOfDay), "o")

                Case "ONAIRLOCATIONID"
                    ' A missing controller gives "" rather than an error.
                    returnvalue = If(station.Controller?.LocationId.ToString(), "")

                Case "ONAIRLOCATIONNAME"
                    returnvalue = If(station.Controller?.LocationName, "")

                Case "ONAIRNETWORKNAME"
                    returnvalue = If(station.Controller?.NetworkName, "")

                Case "STATIONNAME"
                    returnvalue = station.StationInfo.StationName

                Case "STATIONTAGLINE"
                    returnvalue = station.StationInfo.Tagline

                Case "STATIONCALLSIGN"
                    returnvalue = station.StationInfo.CallSign

                Case Else
                    ' Mid is applied to the original name, not the upper-cased one, so the case of
                    ' the format string survives. This matters because "MM" and "mm" mean
                    ' different things.
                    Select Case Left(UCase(elementname), 3)

                        Case "GMT"
                            Select Case UCase(elementname)
                                'GMTHOUR GMTHOUR24 GMTHOUR12
                                Case "GMTHOUR", "GMTHOUR24"
                                    returnvalue = Format(Date.UtcNow, "HH")
                                Case "GMTHOUR12"
                                    returnvalue = Format(Date.UtcNow, "h tt")
                                Case Else
                                    ' Mid from position 5 skips "GMT" plus one separator
                                    ' character, so "GMT_yyyy" formats the UTC year.
                                    returnvalue = Format(Date.UtcNow, Mid(elementname, 5))
                            End Select

                        Case "NOW"
                            Select Case UCase(elementname)
                                Case "NOWHOUR", "NOWHOUR24"
                                    returnvalue = Format(Now, "HH")
                                Case "NOWHOUR12"
                                    returnvalue = Format(Now, "h tt")
                                Case Else
                                    ' With "NOW" this gives local time, so "NOW_dd/MM" gives
                                    ' today's day and month.
                                    returnvalue = Format(Now, Mid(elementname, 5))
                            End Select

                        Case "NEX" 'next hour
                            Select Case UCase(elementname)
                                Case "NEXTHOUR", "NEXTHOUR24"
                                    ' One hour is added to local time, so "NEXTHOUR" at 23:40
                                    ' gives "00".
                                    returnvalue = Format(DateAdd("h", 1, Now), "HH")
                                Case "NEXTHOUR12"
                                    returnvalue = Format(DateAdd("h", 1, Now), "h tt")
                                Case Else
                                    If UCase(elementname).StartsWith("NEXTDAY") Then
                                        ' Position 9 skips "NEXTDAY" plus one separator, so
                                        ' "NEXTDAY_dddd" gives tomorrow's weekday name.
                                        returnvalue = Format(DateAdd("d", 1, Now), Mid(elementname, 9))
                                    Else
                                        ' Position 6 skips "NEXT" plus one separator, so "NEXT_mm"
                                        ' formats the time one hour ahead.
                                        returnvalue = Format(DateAdd("h", 1, Now), Mid(elementname, 6))
                                    End If
                            End Select
                        Case Else
                            ' The unknown name is placed into the resource text as its {0}
                            ' argument.
                            returnvalue = String.Format(My.Resources.OCPResources.UnknownTagValueText, elementname)
                    End Select
            End Select

            'Make sure that show presenters names do not include <stage directions>
            If known AndAlso station.Settings.RemoveShowPresenterChevrons Then
                ' Removes <stage directions> from names and show fields that users may have typed
                ' them into.
                returnvalue = MediaEngineCoreMethods.RemoveTextInChevrons(returnvalue)
            End If

            Return returnvalue
        End Function

    End Class

End Namespace
