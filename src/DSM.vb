Imports SolidWorks.Interop.sldworks

Public Module DSM

    ''' <summary>
    ''' Must be set before DSMSAK runs, since the active document is read from it.
    ''' </summary>
    Public swApplication As SldWorks

    ''' <summary>
    ''' ＤＳＭ作成: writes the design structure matrix of the active assembly's top-level
    ''' components, 1 where a mate joins two of them, as "name_DSM.csv" beside the assembly.
    ''' </summary>
    Public Sub DSMSAK()
        Dim swModel As ModelDoc2 = swApplication.ActiveDoc
        ' TypeOf on Nothing is False, so having no open document also lands here; OrElse keeps
        ' GetPathName off non-assemblies.
        If TypeOf swModel IsNot AssemblyDoc OrElse swModel.GetPathName = "" Then
            MsgBox("保存済みのアセンブリを開いてから実行してください。", MsgBoxStyle.Exclamation, "ＣＡＤ便利ツール")
            Exit Sub
        End If

        Dim comps() As Object = CType(swModel, AssemblyDoc).GetComponents(True)
        ' Row 0 is the header and starts empty, so it gains a blank corner cell before the names.
        Dim lines As New List(Of String) From {""}
        For i As Integer = 0 To UBound(comps)
            lines(0) &= "," & comps(i).Name2
            ' Holds one cell per component; cells left Nothing join as empty fields, and the
            ' diagonal stays empty because j <> i.
            Dim cells(UBound(comps)) As String
            Dim mates As Object = comps(i).GetMates()
            If mates IsNot Nothing Then
                For Each swMate As Object In mates
                    For k As Integer = 0 To swMate.GetMateEntityCount() - 1
                        ' A mate entity on a component outside the top-level list gives -1 and is
                        ' skipped.
                        Dim j As Integer = Array.IndexOf(comps, swMate.MateEntity(k).ReferenceComponent)
                        If j >= 0 And j <> i Then cells(j) = "1"
                    Next
                Next
            End If
            lines.Add(comps(i).Name2 & "," & Join(cells, ","))
        Next

        ' Cuts the path at its last dot, e.g. dir\Asm.SLDASM becomes dir\Asm_DSM.csv.
        Dim csvPath As String = Left(swModel.GetPathName, InStrRev(swModel.GetPathName, ".") - 1) & "_DSM.csv"
        IO.File.WriteAllLines(csvPath, lines)
        MsgBox("ＤＳＭを作成しました。" & vbCr & csvPath, MsgBoxStyle.Information, "ＣＡＤ便利ツール")
    End Sub

End Module
