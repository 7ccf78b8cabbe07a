' Turns the text replies of Enigma 1 and Enigma 2 set-top box web interfaces into BoxSignal,
' BoxStatus, Bouquet and Channel objects, handing results back through ByRef arguments or the
' caller's lists. Enigma 1 replies are read by finding fixed markers with IndexOf and Substring,
' either in HTML, in JavaScript-style assignments, or in semicolon-separated lines. Enigma 2
' replies first go through SanitizeXmlString, are then loaded into an XmlDocument with its
' resolver cleared, and are read by element name. Every Parse function wraps any exception it hits
' in a StatusException whose message names the step, so callers get either a Boolean result or
' that one exception type.
Imports System.ComponentModel
Imports System.Xml
Imports System.Text
Imports System.IO

Module ResponseParser

    ''' <summary>
    ''' Copies the string one UTF-16 unit at a time into a builder sized to the input, keeping only
    ''' units that XML 1.0 allows and the halves of complete surrogate pairs, so that
    ''' XmlDocument.Load in the Enigma 2 parsers does not stop on stray control characters. Example:
    ''' "A" &amp; ChrW(1) &amp; "B" comes back as "AB". Nothing is rejected with
    ''' ArgumentNullException; inside the parsers' Try blocks that surfaces as a StatusException.
    ''' </summary>
    Public Function SanitizeXmlString(ByVal xml As String) As String
        If xml Is Nothing Then
            Throw New ArgumentNullException("xml")
        End If

        Dim buffer As New StringBuilder(xml.Length)
        Dim c As Char
        For i As Integer = 0 To xml.Length - 1
            c = xml(i)

            ' AscW gives one UTF-16 code unit, so the halves of a surrogate pair (&HD800 to
            ' &HDFFF) fail the test; a whole pair is one character above &HFFFF and is kept, while
            ' a lone half is dropped.
            If IsLegalXmlChar(AscW(c)) OrElse Char.IsSurrogatePair(xml, i) OrElse (i > 0 AndAlso Char.IsSurrogatePair(xml, i - 1)) Then
                'Only append if Char is legal in XML
                buffer.Append(c)
            End If
        Next

        Return buffer.ToString()
    End Function

    ''' <summary>
    ''' Checks a value against the XML 1.0 character ranges: tab, line feed, carriage return,
    ''' &amp;H20 to &amp;HD7FF, &amp;HE000 to &amp;HFFFD and &amp;H10000 to &amp;H10FFFF.
    ''' SanitizeXmlString only ever passes one UTF-16 unit, so for that caller the last range never
    ''' matches, and &amp;HFFFE, &amp;HFFFF and every other value below &amp;H20 are refused.
    ''' </summary>
    Public Function IsLegalXmlChar(ByVal character As Integer) As Boolean
        Return ( _
             character = &H9 _
          OrElse character = &HA _
          OrElse character = &HD _
          OrElse (character >= &H20 AndAlso character <= &HD7FF) _
          OrElse (character >= &HE000 AndAlso character <= &HFFFD) _
          OrElse (character >= &H10000 AndAlso character <= &H10FFFF) _
      )
    End Function

#Region "Enigma 1"

#Region "Signal and status"

    ''' <summary>
    ''' Reads an Enigma 1 HTML signal page by position. The first two checkbox value attributes give
    ''' lock and sync. The first three centred table cells then give SNR and AGC, each cut at its
    ''' percent sign, and BER, cut at the next tag. The page must keep that cell order. The function
    ''' never returns False: it either fills Signal and returns True, or throws StatusException.
    ''' </summary>
    Public Function ParseE1Signal(ByVal Output As String, ByRef Signal As BoxSignal) As Boolean
        Try

            Dim mlock As Boolean 'LOCK Indicator - Checkbox checked?
            Dim msync As Boolean 'SYNC Indicator - Checkbox checked?

            Dim mAGC As String 'AGC value [NOT in dB]
            Dim mSNR As String 'SNR value [NOT in dB]
            Dim mBER As String 'Bit Error Rate value
            Dim mdB As Decimal 'dB value

            Dim mSig As String 'Control string for HTML parsing

            'Get lock CheckBox state
            mSig = "type=""checkbox"" value="""
            ' The value is the text after the first checkbox's value=" up to the next quote; only
            ' "on", in any case, sets lock, and anything else leaves it False.
            Dim mCheck As String = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mCheck = mCheck.Substring(0, mCheck.IndexOf(""""))

            If mCheck.ToLower = "on" Then mlock = True

            'Get sync CheckBox state
            mCheck = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            ' Searching again inside the text after the first checkbox skips past that one, so the
            ' value read here is the second checkbox's, used as sync.
            mCheck = mCheck.Substring(mCheck.IndexOf(mSig) + mSig.Length)
            mCheck = mCheck.Substring(0, mCheck.IndexOf(""""))

            If mCheck.ToLower = "on" Then msync = True

            'Get Signal quality levels
            mSig = "<td align=""center"">"
            ' Output is cut past each cell marker in turn, so each later IndexOf starts after the
            ' cells already consumed.
            Output = Output.Substring(Output.IndexOf(mSig) + mSig.Length)

            'Get SNR
            mSNR = Output.Substring(0, Output.IndexOf("%"))
            'Go to next cell
            Output = Output.Substring(Output.IndexOf(mSig) + mSig.Length)

            'Get AGC
            mAGC = Output.Substring(0, Output.IndexOf("%"))
            'Go to next cell
            Output = Output.Substring(Output.IndexOf(mSig) + mSig.Length)

            'Get BER
            mBER = Output.Substring(0, Output.IndexOf("<"))

            'Estimate dB value from SNR value for better visualization
            mdB = Math.Round(CDbl(mSNR) / 6.5, 2)

            ' CInt rounds numeric text and throws on anything else, which turns into a
            ' StatusException. dB is SNR divided by 6.5 to two places: an SNR of "65" gives 10.00.
            With Signal
                .Lock = mlock
                .Sync = msync
                .AGC = CInt(mAGC)
                .SNR = CInt(mSNR)
                .BER = CInt(mBER)
                .dB = mdB
            End With

        Catch ex As Exception
            Throw New StatusException(ex, "Enigma 1 signal parsing failed")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Reads an Enigma 1 status page made of assignments such as var agc = "75%"; each value is the
    ''' text from its marker to the next semicolon, trimmed. For AGC and SNR, quotes and percent
    ''' signs are removed, so that example yields "75"; BER loses only quotes. Service name and
    ''' reference are instead read between the opening quote and the next quote, so a semicolon
    ''' inside them is kept.
    ''' </summary>
    Public Function ParseE1Status(ByVal Output As String, ByRef Status As BoxStatus) As Boolean

        Try
            Dim mAGC As String 'AGC value [NOT in dB]
            Dim mSNR As String 'SNR value [NOT in dB]
            Dim mBER As String 'Bit Error Rate value
            Dim mdB As Decimal 'dB value

            Dim mchannel As String 'Current service name
            Dim mreference As String 'Current service reference
            Dim mStandby As String 'Standby mode ("0" = not in standby, "1" = in standby)
            Dim mMute As String 'Mute state ("0" = not muted, "1" = muted)

            Dim mVolume As String 'Output volume

            Dim mSig As String 'Control string for HTML parsing

            'Get AGC signal strength value
            mSig = "var agc = "
            mAGC = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mAGC = mAGC.Substring(0, mAGC.IndexOf(";")).Trim
            mAGC = mAGC.Replace("""", "").Replace("%", "").Trim

            'Get SNR value
            mSig = "var snr = "
            mSNR = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mSNR = mSNR.Substring(0, mSNR.IndexOf(";")).Trim
            mSNR = mSNR.Replace("""", "").Replace("%", "").Trim

            'Get BER value
            mSig = "var ber = "
            mBER = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mBER = mBER.Substring(0, mBER.IndexOf(";")).Trim
            mBER = mBER.Replace("""", "").Trim

            'Estimate dB value from SNR value
            mdB = Math.Round(CDbl(mSNR) / 6.5, 2)

            'Get serviceName
            mSig = "var serviceName = """
            mchannel = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mchannel = mchannel.Substring(0, mchannel.IndexOf("""")).Trim

            'Get serviceReference
            mSig = "var serviceReference = """
            mreference = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mreference = mreference.Substring(0, mreference.IndexOf("""")).Trim

            'Get standby mode actual state
            mSig = "var standby = "
            mStandby = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mStandby = mStandby.Substring(0, mStandby.IndexOf(";")).Trim

            'Get mute state
            mSig = "var mute = "
            mMute = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mMute = mMute.Substring(0, mMute.IndexOf(";")).Trim

            'Get output volume
            mSig = "var volume = "
            mVolume = Output.Substring(Output.IndexOf(mSig) + mSig.Length)
            mVolume = mVolume.Substring(0, mVolume.IndexOf(";")).Trim

            ' Standby and mute go through CBool, so "0" gives False and "1" gives True. dB is the
            ' same SNR / 6.5 estimate as in the signal parser.
            With Status
                .AGC = CInt(mAGC)
                .SNR = CInt(mSNR)
                .BER = CInt(mBER)
                .dB = mdB
                .Channel = mchannel
                .Reference = mreference
                .Standby = CBool(mStandby)
                .Mute = CBool(mMute)
                .Volume = CInt(mVolume)
            End With


        Catch ex As Exception
            Throw New StatusException(ex, "Enigma 1 status parsing failed")
        End Try

        Return True

    End Function

#End Region

#Region "Bouquets and services lists"

    ''' <summary>
    ''' Turns each line of the form "reference;name", optionally followed by ";selected", into a
    ''' Bouquet appended to the caller's list; the list is not cleared, so repeated calls add to it.
    ''' The loop stops one short of the last piece produced by splitting on line feeds, so the text
    ''' after the final line feed is never read; an empty reply adds nothing.
    ''' </summary>
    Public Function ParseE1Bouquets(ByVal Output As String, ByRef mBouquets As BindingList(Of Bouquet)) As Boolean


        Try

            Dim OutputS() As String = Output.Split(vbLf)
            For n As Integer = 0 To OutputS.Length - 2
                Dim mBq As New Bouquet
                mBq.Reference = OutputS(n).Substring(0, OutputS(n).IndexOf(";")).Trim
                mBq.Name = OutputS(n).Substring(OutputS(n).IndexOf(";") + 1).Trim

                'Set active (selected) bouquet
                If OutputS(n).IndexOf(";selected") > -1 Then
                    mBq.Selected = True
                    ' Name is everything after the first semicolon, so the flag is cut off here:
                    ' "ref;Favourites;selected" gives Name "Favourites" with Selected set.
                    mBq.Name = mBq.Name.Substring(0, mBq.Name.IndexOf(";selected"))
                End If

                mBouquets.Add(mBq)
            Next

        Catch ex As Exception
            Throw New StatusException(ex, "Failed to parse Enigma 1 bouquets list!")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Empties bq.Channels and then refills it from lines shaped like the bouquet list, with the
    ''' same rule of skipping the piece after the last line feed. The function has no declared
    ''' return type, so its True comes back as an Object.
    ''' </summary>
    Public Function ParseE1BouquetServices(ByVal Output As String, ByRef bq As Bouquet)
        Try

            Dim OutputS() As String = Output.Split(vbLf)
            bq.Channels.Clear()
            For n As Integer = 0 To OutputS.Length - 2
                Dim ch As New Channel
                ch.Reference = OutputS(n).Substring(0, OutputS(n).IndexOf(";")).Trim
                ch.Name = OutputS(n).Substring(OutputS(n).IndexOf(";") + 1).Trim
                ' A name part with another semicolon is a normal service: "ref;News;x" gives Name
                ' "News". A line with no second semicolon, such as "ref;Section", keeps "Section"
                ' as its name and is flagged as a marker.
                If ch.Name.IndexOf(";") > -1 Then
                    ch.Name = ch.Name.Substring(0, ch.Name.IndexOf(";")).Trim
                Else
                    ch.Marker = True
                End If

                'Set active (selected) channel
                If OutputS(n).IndexOf(";selected") > -1 Then ch.Selected = True

                bq.Channels.Add(ch)
            Next

        Catch ex As Exception
            Throw New StatusException(ex, $"Failed to parse Enigma 1 services for bouquet {bq.Name}")
        End Try

        Return True

    End Function

#End Region

#Region "Zapping"

    ''' <summary>
    ''' Output is not read; the function returns True unless an exception is raised.
    ''' </summary>
    Public Function ParseE1ZAPService(ByVal Output As String, ByVal ch As Channel)
        Try

        Catch ex As Exception
            Throw New StatusException(ex, $"Failed to zap Enigma 1 service:  {ch.Name}")
        End Try

        Return True

    End Function

#End Region

#End Region

#Region "Enigma 2"

#Region "Signal and status"

    ''' <summary>
    ''' Reads e2snrdb, e2snr, e2ber and e2acg. The variable agc holds the e2snr percentage and
    ''' becomes Signal.SNR, while e2acg feeds Signal.AGC. Replies that put dB and percentage in each
    ''' other's elements are swapped back. A missing dB figure is estimated as percentage / 6.5, and
    ''' a missing percentage as dB * 6.5. If the final percentage text is not numeric, every field
    ''' is set to -1 and lock and sync to False instead of throwing.
    ''' </summary>
    Public Function ParseE2Signal(ByVal Output As String, ByRef Signal As BoxSignal) As Boolean


        Try

            Output = ResponseParser.SanitizeXmlString(Output)

            ' Both commas and dots in the dB text are rewritten to this separator, so "10.5" and
            ' "10,5" convert to the same Decimal under the current culture.
            Dim Decimal_Separator As String = main.DecimalSeparator()

            Dim XmlDoc As New XmlDocument
            ' A cleared resolver stops XmlDocument from fetching external DTDs or entities while
            ' loading; every Enigma 2 parser here does the same.
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            Dim XmlDB As XmlNodeList = XmlDoc.GetElementsByTagName("e2snrdb")
            Dim XmlPct As XmlNodeList = XmlDoc.GetElementsByTagName("e2snr")
            Dim XmlBER As XmlNodeList = XmlDoc.GetElementsByTagName("e2ber")
            Dim Xmlagc As XmlNodeList = XmlDoc.GetElementsByTagName("e2acg")

            Dim agc As String = XmlPct(0).InnerText.ToLower.Replace("%", "").Trim 'agc
            Dim db As String = XmlDB(0).InnerText.ToLower.Replace("db", "").Trim.Replace(",", Decimal_Separator).Replace(".", Decimal_Separator) 'db (estimated)

            Dim tmp As String 'to switch values for percentage and decibel

            ' Example of the swap: e2snrdb "65 %" with e2snr "10 dB" leaves db "10" and agc "65".
            ' If e2snr is a plain "65" instead, db becomes the estimate 65 / 6.5 = "10", or "0" if
            ' agc cannot be converted.
            If db.IndexOf("%") > -1 Then 'percentage instead dB
                If agc.IndexOf("db") > -1 Then 'percentage value from estimating
                    'switch values and clean them
                    tmp = db
                    db = agc
                    agc = tmp
                    db = db.Replace("db", "").Trim.Replace(",", Decimal_Separator).Replace(".", Decimal_Separator)
                    agc = agc.Replace("%", "").Trim
                Else
                    Try
                        db = Math.Round(CInt(agc) / 6.5, 2).ToString.Replace(",", Decimal_Separator).Replace(".", Decimal_Separator) 'set estimated value
                    Catch ex As Exception
                        db = 0
                    End Try
                End If
            End If

            ' After the step above, agc can still hold "db" only when the dB text had no percent
            ' sign. In that case SNR is rebuilt as dB * 6.5 rounded to a whole number, so "10"
            ' gives "65", and a failed conversion gives "0".
            If agc.IndexOf("db") > -1 Then 'value not from estimate
                Try
                    agc = Math.Round(Convert.ToDouble(CType(db, Decimal)) * 6.5, 0).ToString.Replace(",", Decimal_Separator).Replace(".", Decimal_Separator)
                Catch ex As Exception
                    agc = 0
                End Try
            End If

            If IsNumeric(agc) Then
                Signal.AGC = CInt(Xmlagc(0).InnerText.Replace("%", "").Trim) 'agc
                Signal.BER = CInt(CLng(XmlBER(0).InnerText.Trim)) 'ber

                Signal.SNR = CInt(agc) 'snr
                Signal.dB = CType(db, Decimal)
                Signal.Lock = True
                Signal.Sync = True
            Else
                Signal.dB = -1 'db
                Signal.AGC = -1 'agc
                Signal.BER = -1 'ber
                Signal.SNR = -1 'snr
                Signal.Lock = False
                Signal.Sync = False
            End If

        Catch ex As Exception
            Throw New StatusException(ex, "Enigma 2 signal parsing failed")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sets Standby from the first e2instandby element: "true" or "false" in any case. Any other
    ''' text leaves the caller's value as it was and still returns True. A missing element makes the
    ''' InnerText read fail, which is rethrown as StatusException.
    ''' </summary>
    Public Function ParseE2PowerState(ByVal Output As String, ByRef Standby As Boolean) As Boolean

        Try
            Output = ResponseParser.SanitizeXmlString(Output)

            Dim XmlDoc As New XmlDocument
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            Dim XmlStbState As XmlNodeList = XmlDoc.GetElementsByTagName("e2instandby")

            Dim stbstate As String = XmlStbState(0).InnerText.ToLower.Trim

            Select Case stbstate
                Case "false"
                    Standby = False
                Case "true"
                    Standby = True
                Case Else

            End Select

        Catch ex As Exception
            Throw New StatusException(ex, "Enigma 2 power state parsing failed")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Level, from e2current, and Mute, true when e2ismuted reads "true", are written only when
    ''' e2result is "true". Otherwise the function returns False and leaves both untouched.
    ''' Malformed XML or missing elements throw StatusException.
    ''' </summary>
    Public Function ParseE2Volume(ByVal Output As String, ByRef Level As Integer, ByRef Mute As Boolean) As Boolean

        Try

            Output = ResponseParser.SanitizeXmlString(Output)

            Dim XmlDoc As New XmlDocument
            Dim XmlResult As XmlNodeList
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            XmlResult = XmlDoc.GetElementsByTagName("e2result")
            Dim res As String = XmlResult(0).InnerText.ToLower.Trim

            If res = "true" Then
                Dim XmlLvl As XmlNodeList = XmlDoc.GetElementsByTagName("e2current")
                Dim XmlMute As XmlNodeList = XmlDoc.GetElementsByTagName("e2ismuted")
                Level = CInt(XmlLvl(0).InnerText.Trim)
                Mute = (XmlMute(0).InnerText.ToLower.Trim = "true")
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New StatusException(ex, "Enigma 2 volume state parsing failed")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns True only when the first e2result reads "true" in any case, and False for any other
    ''' text. Unreadable XML or a missing e2result throws StatusException rather than returning
    ''' False.
    ''' </summary>
    Public Function ParseE2RCCommand(ByVal Output As String) As Boolean


        Try

            Output = ResponseParser.SanitizeXmlString(Output)

            Dim XmlDoc As New XmlDocument
            Dim XmlResult As XmlNodeList
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            XmlResult = XmlDoc.GetElementsByTagName("e2result")

            Dim res As String = XmlResult(0).InnerText.ToLower.Trim

            If res = "true" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New StatusException(ex, "Enigma 2 RC command response parsing failed")
        End Try

    End Function

#End Region

#Region "Bouquets and services lists"

    ''' <summary>
    ''' Copies the first e2servicename and e2servicereference in the reply, trimmed, into the
    ''' caller's Channel; any later ones are ignored.
    ''' </summary>
    Public Function ParseE2CurrentService(ByVal Output As String, ByRef Ch As Channel) As Boolean

        Try

            Output = SanitizeXmlString(Output)

            Dim XmlDoc As New XmlDocument
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            Dim mref As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicereference")
            Dim mname As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicename")

            Ch.Name = mname.Item(0).InnerText.Trim
            Ch.Reference = mref.Item(0).InnerText.Trim

        Catch ex As Exception
            Throw New StatusException(ex, "Failed to parse current service informations!")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Like the current-service parser, it also hands back the first e2eventname. If any of the
    ''' three elements is absent, Item(0) is Nothing and the InnerText read throws, which ends up as
    ''' StatusException.
    ''' </summary>
    Public Function ParseE2Current(ByVal Output As String, ByRef Ch As Channel, ByRef CurrentEvent As String) As Boolean

        Try

            Output = SanitizeXmlString(Output)

            Dim XmlDoc As New XmlDocument
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            Dim mref As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicereference")
            Dim mname As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicename")
            Dim mevent As XmlNodeList = XmlDoc.GetElementsByTagName("e2eventname")

            Ch.Name = mname.Item(0).InnerText.Trim
            Ch.Reference = mref.Item(0).InnerText.Trim
            CurrentEvent = mevent.Item(0).InnerText.Trim

        Catch ex As Exception
            Throw New StatusException(ex, "Failed to parse current channel/event!")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Pairs e2servicename and e2servicereference elements by index, so the nth name is taken as
    ''' the nth reference's bouquet; the text is not trimmed. Bouquets are appended to the caller's
    ''' list without clearing it, and a reply with fewer names than references throws partway,
    ''' leaving the bouquets already added in the list.
    ''' </summary>
    Public Function ParseE2Bouquets(ByVal Output As String, ByRef mBouquets As BindingList(Of Bouquet)) As Boolean


        Try


            Output = SanitizeXmlString(Output)

            Dim XmlDoc As New XmlDocument
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            Dim mref As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicereference")
            Dim mname As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicename")

            For n As Integer = 0 To mref.Count - 1
                Dim mbq As New Bouquet
                mbq.Name = mname(n).InnerText
                mbq.Reference = mref(n).InnerText
                mBouquets.Add(mbq)

            Next

        Catch ex As Exception
            Throw New StatusException(ex, "Failed to parse Enigma 2 bouquets list!")
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The existing channels are cleared only after the XML has loaded, so an unreadable reply
    ''' leaves them intact, but a failure inside the loop leaves a partial list. Entries are paired
    ''' by index as in the bouquet parser, and references beginning with "1:64:" are flagged as
    ''' markers.
    ''' </summary>
    Public Function ParseE2BouquetServices(ByVal Output As String, ByRef bq As Bouquet)
        Try

            Output = SanitizeXmlString(Output)

            Dim XmlDoc As New XmlDocument
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(New StringReader(Output))
            Dim mref As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicereference")
            Dim mname As XmlNodeList = XmlDoc.GetElementsByTagName("e2servicename")

            bq.Channels.Clear()

            For n As Integer = 0 To mref.Count - 1

                Dim ch As New Channel
                ch.Name = mname(n).InnerText
                ch.Reference = mref(n).InnerText
                If ch.Reference.StartsWith("1:64:") Then ch.Marker = True

                bq.Channels.Add(ch)

            Next

        Catch ex As Exception
            Throw New StatusException(ex, $"Failed to parse Enigma 2 services for bouquet {bq.Name}")
        End Try

        Return True

    End Function

#End Region

#Region "Zapping"

    ''' <summary>
    ''' The sanitised text is not used further, so the result is True for any non-Nothing Output;
    ''' Nothing raises ArgumentNullException, which is rethrown as StatusException.
    ''' </summary>
    Public Function ParseE2ZAPService(ByVal Output As String, ByVal ch As Channel)
        Try

            Output = ResponseParser.SanitizeXmlString(Output)

        Catch ex As Exception
            Throw New StatusException(ex, $"Failed to zap Enigma 2 service:  {ch.Name}")
        End Try

        Return True

    End Function

#End Region

#End Region

End Module

''' <summary>
''' Carries a readable message together with the Message and stack trace of the exception a parser
''' caught. The base class is built with its parameterless constructor, so that information is
''' reachable only through CustomMessage, ExceptionMessage and ParentMethod, not through the base
''' Message or InnerException.
''' </summary>
<Serializable()>
Public Class StatusException
    Inherits ApplicationException

    Private _Exception As Exception
    Private _customMessage, _parentMethod, _ExceptionMessage As String

    Public ReadOnly Property CustomMessage As String
        Get
            Return _customMessage
        End Get
    End Property
    Public ReadOnly Property ParentMethod As String
        Get
            Return _parentMethod
        End Get
    End Property
    Public ReadOnly Property ExceptionMessage As String
        Get
            Return _ExceptionMessage
        End Get
    End Property

    Sub New(ByVal ex As Exception, Optional ByVal customMessage As String = "")
        If Not IsNothing(ex) Then
            _ExceptionMessage = ex.Message
            ' ParentMethod receives the whole trimmed stack trace text of the caught exception,
            ' not only a method name.
            _parentMethod = ex.StackTrace.Trim

        Else
            ' With no exception given, both texts become empty strings rather than Nothing, so the
            ' properties can be shown without a null check.
            _ExceptionMessage = ""
            _parentMethod = ""
        End If
        _Exception = ex
        _customMessage = customMessage
    End Sub

End Class
