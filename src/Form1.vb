''' <summary>
''' A Windows form that opens drive C through NTFSExplorer.NTFSDrive, reports any load errors, and
''' writes one MFT record's contents into TextBox1. Button1 must be clicked first, because it
''' creates the aNTFS instance that the other two handlers share; until then Button2 and Button3 do
''' nothing. Button3 fetches record 5 and writes the boot sector text, the BIOS parameter block text
''' and the record header. It then writes each attribute as the type chosen by the start of its
''' header description.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Shared by all three handlers. It stays Nothing until Button1 runs.
    ''' </summary>
    Dim aNTFS As NTFSExplorer.NTFSDrive = Nothing

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Each click builds a fresh drive object and drops the previous one, so Errors reflects
        ' only this load.
        aNTFS = New NTFSExplorer.NTFSDrive("C")
        If aNTFS.Errors.Count > 0 Then
            Dim m As String = ""
            ' Joins every message, one per line, so a single message box shows them all.
            For Each message In aNTFS.Errors
                m &= message & vbCrLf
            Next
            MsgBox(m)
        Else
            MsgBox("No errors")
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Without a prior Button1 click the press is ignored.
        If aNTFS IsNot Nothing Then
            aNTFS.Activate()
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Cleared first because every later line appends, so only this click's output shows.
        TextBox1.Text = ""
        If aNTFS IsNot Nothing Then

            Dim mfrNumber As ULong = 5
            Dim aMFR As NTFSExplorer.NTFSDrive.MFR = aNTFS.GetMFTRecord(mfrNumber)

            ' A missing record stops before any volume information is written.
            If aMFR Is Nothing Then
                TextBox1.Text &= "MFR is nothing" & vbCrLf
                Exit Sub
            End If

            TextBox1.Text &= "NTFS Volume Info - Boot Sector" & vbCrLf
            TextBox1.Text &= aNTFS.BootSector.ToString
            TextBox1.Text &= "NTFS Volume Info - BIOS Parameter Block Data" & vbCrLf
            TextBox1.Text &= aNTFS.BPD.ToString

            TextBox1.Text &= "MFT Record Number " & mfrNumber & vbCrLf
            TextBox1.Text &= aMFR.MFRHeader.ToString

            ' The prefix tests are separate If blocks, so a description matching none of them adds
            ' nothing. Each assignment converts the attribute to the subtype named by its prefix.
            For Each anyattr In aMFR.colAttributes
                Dim sdes As String = anyattr.AttributeHeader.Description
                If sdes.StartsWith("$STANDARD_INFORMATION") Then
                    Dim aSTNR As NTFSExplorer.NTFSDrive.StandardInformation = anyattr
                    TextBox1.Text &= aSTNR.ToString
                End If
                If sdes.StartsWith("$FILE_NAME") Then
                    Dim aNAME As NTFSExplorer.NTFSDrive.NameInformation = anyattr
                    TextBox1.Text &= aNAME.ToString
                End If
                If sdes.StartsWith("$VOLUME_NAME") Then
                    Dim aVOL As NTFSExplorer.NTFSDrive.VolumeNameInformation = anyattr
                    TextBox1.Text &= aVOL.ToString
                End If
                If sdes.StartsWith("$VOLUME_INFORMATION") Then
                    Dim aINFO As NTFSExplorer.NTFSDrive.VolumeInformation = anyattr
                    TextBox1.Text &= aINFO.ToString
                End If
                If sdes.StartsWith("$DATA") Then
                    Dim aDATA As NTFSExplorer.NTFSDrive.DataInformation = anyattr
                    TextBox1.Text &= aDATA.ToString
                End If

                If sdes.StartsWith("$INDEX_ROOT") Then
                    Dim aIR As NTFSExplorer.NTFSDrive.RootIndexInformation = anyattr
                    TextBox1.Text &= aIR.ToString
                End If

                If sdes.StartsWith("$INDEX_ALLOCATION") Then
                    Dim anIA As NTFSExplorer.NTFSDrive.IndexAllocation = anyattr
                    TextBox1.Text &= anIA.ToString
                End If

                If sdes.StartsWith("$BITMAP") Then
                    Dim aBM As NTFSExplorer.NTFSDrive.BitmapInformation = anyattr
                    TextBox1.Text &= aBM.ToString
                End If

                If sdes.StartsWith("$LOGGED_UTILITY_STREAM") Then
                    Dim aUS As NTFSExplorer.NTFSDrive.UtilityStreamInformation = anyattr
                    TextBox1.Text &= aUS.ToString
                End If

            Next

        End If
    End Sub
End Class
