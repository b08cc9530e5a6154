''' <summary>
''' COM-visible entry point to the XML editing in the XMP module. Its enum is cast to
''' XMP.ZUGFeRDProfile by numeric value, so both enums must keep the same member order.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class easyXMP
    Public Enum ZUGFeRDProfile
        basic
        comfort
        extended
    End Enum
    ''' <summary>
    ''' Returns the packet with ZUGFeRD metadata added. The default profile here is comfort, whereas
    ''' the XMP module's own default is basic.
    ''' </summary>
    Public Shared Function XMP_AddZUGFeRD(XMPData() As Byte, Optional ZProfile As ZUGFeRDProfile = ZUGFeRDProfile.comfort, Optional VersionSTR As String = "1p0") As Byte()
        On Error Resume Next

        Dim XMPSegmentES() As Byte = New Byte() {}
        Dim XMPSegmentOD() As Byte = New Byte() {}
        Dim XMPSegmentCD() As Byte = New Byte() {}
        Dim XMPSegmentED() As Byte = New Byte() {}
        Dim XMPSegmentRD() As Byte = New Byte() {}

        Dim XMPDataSTR As String = System.Text.Encoding.UTF8.GetString(XMPData)
        Dim xmpS() As Byte = Text.Encoding.UTF8.GetBytes("<x:xmpmeta")
        Dim xmpE() As Byte = Text.Encoding.UTF8.GetBytes("</x:xmpmeta")
        Dim xmpES() As Byte = Text.Encoding.UTF8.GetBytes(">")
        Dim sStart As Long = 0, sEnd As Long = 0, sEndSum As Long = 0
        ' The empty array is the result on every path that reaches no assignment below, such as
        ' input that is Nothing or 10 bytes or shorter.
        XMP_AddZUGFeRD = XMPSegmentED

        If XMPData Is Nothing Then Exit Function
        Err.Clear()

        If XMPData.Length > 10 Then
            If Err.Number = 0 Then

                ' When none of the three markers occurs, the data is taken as bare XMP XML and
                ' edited whole. Otherwise only the x:xmpmeta element is cut out and edited, so the
                ' wrapper bytes around it survive exactly as they were.
                If InStr(LCase(XMPDataSTR), Chr(60) & Chr(63)) = 0 And InStr(LCase(XMPDataSTR), Chr(63) & Chr(62)) = 0 And InStr(LCase(XMPDataSTR), "xpacket begin") = 0 Then
                    XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)
                Else


                    ' Both searches run over the raw bytes, and their results are used as
                    ' zero-based byte positions. A start below 1 sends the whole buffer to the XML
                    ' editor instead.
                    sStart = PlainHelper.SearchByteArray(XMPData, xmpS, -1, -1, False)
                    sEnd = PlainHelper.SearchByteArray(XMPData, xmpE, -1, -1, False)

                    If sStart < 1 Then
                        XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)
                    Else
                        If sEnd > sStart Then
                            ' Moves sEnd from the start of the closing tag to its '>', so the cut
                            ' covers the full end tag.
                            sEnd = PlainHelper.SearchByteArray(XMPData, xmpES, CInt(sEnd + 1), -1, False)
                            ' Three slices follow. For example, with 100 bytes, sStart 20 and the
                            ' '>' at 90: the prefix is bytes 0–19 (20 bytes), the element is bytes
                            ' 20–90 (sEndSum = 71), and the suffix is bytes 91–99 (100 − 90 − 1 =
                            ' 9).
                            sEndSum = sEnd - sStart + 1
                            If sEndSum < 1 Then
                                XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)
                            Else
                                Array.Resize(XMPSegmentES, CInt(sStart))
                                Array.Copy(XMPData, 0, XMPSegmentES, 0, CInt(sStart))

                                Array.Resize(XMPSegmentOD, CInt(sEndSum))
                                Array.Copy(XMPData, sStart, XMPSegmentOD, 0, CInt(sEndSum))

                                Array.Resize(XMPSegmentCD, CInt(XMPData.Length - sEnd - 1))
                                Array.Copy(XMPData, sStart + sEndSum, XMPSegmentCD, 0, CInt(XMPData.Length - sEnd - 1))

                                ' Only the xmpmeta element is parsed and re-serialized. The prefix
                                ' and suffix are copied back unchanged around the result.
                                XMPSegmentED = XMP.XMP_AddZUGFeRD(XMPSegmentOD, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)

                                If XMPSegmentED Is Nothing Then
                                    XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)
                                Else
                                    Err.Clear()
                                    ' A successful edit adds elements, so a result no longer than
                                    ' the original element is treated as a failure. In that case
                                    ' the whole buffer is edited instead.
                                    If XMPSegmentED.Length > XMPSegmentOD.Length Then
                                        If Err.Number = 0 Then
                                            Array.Resize(XMPSegmentRD, XMPSegmentES.Length + XMPSegmentED.Length + XMPSegmentCD.Length)

                                            Array.Copy(XMPSegmentES, 0, XMPSegmentRD, 0, XMPSegmentES.Length)
                                            Array.Copy(XMPSegmentED, 0, XMPSegmentRD, XMPSegmentES.Length, XMPSegmentED.Length)
                                            Array.Copy(XMPSegmentCD, 0, XMPSegmentRD, (XMPSegmentES.Length + XMPSegmentED.Length), XMPSegmentCD.Length)
                                            XMP_AddZUGFeRD = XMPSegmentRD
                                        Else
                                            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)
                                        End If
                                    Else
                                        XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)
                                    End If
                                End If
                            End If
                        Else
                            XMP_AddZUGFeRD = XMP.XMP_AddZUGFeRD(XMPData, CType(ZProfile, XMP.ZUGFeRDProfile), VersionSTR)
                        End If
                    End If
                End If
            End If
        End If

        Err.Clear()
    End Function
End Class
