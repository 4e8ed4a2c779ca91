Imports System.IO.Compression
Imports TalleVik

''' <summary>
''' Checks that projects survive a save and load, that bad projects are refused, and that grid
''' settings turn into rectangles.
''' </summary>
Public Class ProjectAndGridTests
    <Fact>
    Public Sub SaveAndReopenAProject()
        Dim folder = TempFolder()
        Dim projectPath = Path.Combine(folder, "icons.mohaveicons")
        ' The sheet has one blue square at 10,10 of size 20; the second box applied below, at
        ' 50,50, covers only white.
        Using canvas As New DrivenCanvas(), image = Sheet(100, 100, New Rectangle(10, 10, 20, 20))
            canvas.LoadSheet(SheetFile(folder, image))
            canvas.ApplyDetected({New Rectangle(10, 10, 20, 20), New Rectangle(50, 50, 10, 10)}, False)
            ' After ApplyDetected the last added box is active, so the box at 50,50 becomes
            ' Shield, as the check after reopening shows.
            canvas.RenameActive("Shield")
            Using onCanvas = canvas.CopySheet()
                ' A background preview at tolerance 40 turns the white corner transparent, which
                ' the reopened project must keep.
                canvas.SetBackgroundPreview(BackgroundRemover.Remove(onCanvas, Color.White, 40, True))
            End Using
            Using project = canvas.CreateProject("sheet.png")
                project.Metadata.Tolerance = 40
                project.Save(projectPath)
            End Using
            ' Saving again replaces the file.
            Using project = canvas.CreateProject("sheet.png")
                ' Saving a second project to the same path replaces the file, so the folder still
                ' holds one project.
                project.Save(projectPath)
            End Using
        End Using
        ' Only the sheet and the project are left, so Save leaves no temporary or backup files
        ' behind.
        Assert.Equal({"icons.mohaveicons", "sheet.png"}, Directory.GetFiles(folder).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))

        Using reopened As New DrivenCanvas(), project = ExtractorProject.Load(projectPath)
            reopened.RestoreProject(project)
            ' The order and names of the selections survive the round trip, and so does the active
            ' one.
            Assert.Equal({"icon_001", "Shield"}, reopened.Selections.Select(Function(item) item.Name))
            Assert.Equal(New Rectangle(50, 50, 10, 10), reopened.ActiveSelection.Bounds)
            Assert.Equal("sheet.png", project.Metadata.SourceName)
            Using visible = reopened.CopyVisibleSheet()
                ' The corner pixel was white background, so the restored preview keeps it
                ' transparent.
                Assert.Equal(0, visible.GetPixel(0, 0).A)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ProjectsWithBadContentAreRefused()
        Dim folder = TempFolder()
        Using image = Sheet(20, 20)
            ' NUL is a reserved Windows device name; the second box starts at x 18 with width 5
            ' and runs past the 20-pixel sheet.
            For Each selection In {New ProjectSelection With {.Name = "NUL", .Width = 5, .Height = 5},
                                   New ProjectSelection With {.Name = "a", .X = 18, .Width = 5, .Height = 5}}
                Using project As New ExtractorProject With {.Original = ImagePixels.Copy(image)}
                    project.Metadata.Selections.Add(selection)
                    ' Save throws before it creates any file, as the empty-folder check below
                    ' confirms.
                    Assert.Throws(Of InvalidDataException)(Sub() project.Save(Path.Combine(folder, "bad.mohaveicons")))
                End Using
            Next
        End Using
        Assert.Empty(Directory.GetFiles(folder))
        Dim extra = Path.Combine(folder, "extra.mohaveicons")
        ' An archive with project.json and one unexpected entry, both of them empty.
        Using archive = ZipFile.Open(extra, ZipArchiveMode.Create)
            archive.CreateEntry("project.json")
            archive.CreateEntry("notes.txt")
        End Using
        ' The extra entry or the empty project.json may cause the refusal; the test only requires
        ' InvalidDataException.
        Assert.Throws(Of InvalidDataException)(Function() ExtractorProject.Load(extra))
    End Sub

    <Fact>
    Public Sub GridDialogCellsBecomeSelections()
        Using canvas As New DrivenCanvas(), image = Sheet(100, 100)
            canvas.LoadSheet(SheetFile(TempFolder(), image))
            Using form As New GridSelectionForm(canvas.CopySheet(), False)
                ' The dialog opens with a 4 × 4 grid over the whole sheet.
                Assert.Equal(16, form.Rectangles.Count)
                ' 100 / 4 gives 25-pixel cells, and the first one starts at the origin.
                Assert.Equal(New Rectangle(0, 0, 25, 25), form.Rectangles(0))
                ' ApplyDetected returns how many boxes it added, all 16 cells, under the undo name
                ' "Grid selection".
                Assert.Equal(16, canvas.ApplyDetected(form.Rectangles, form.ReplaceSelections, "Grid selection"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GridRulesSpreadTheRemainderAndRefuseWhatDoesNotFit()
        ' Inset 1 trims each side of a cell, so the first 313-pixel column becomes x 11 and width
        ' 311; the 100-pixel height loses 4 for the label and 1 at the top and bottom, leaving 94.
        Dim grid As New GridSettings With {.Rows = 1, .Columns = 3, .Left = 10, .Right = 10, .GapX = 20, .Inset = 1, .LabelHeight = 4}
        ' 1000 − 20 − 40 = 940 over three columns gives 313, 313 and 314.
        Assert.Equal({New Rectangle(11, 1, 311, 94), New Rectangle(344, 1, 311, 94), New Rectangle(677, 1, 312, 94)}, grid.Rectangles(New Size(1000, 100)))
        ' Zero rows is refused.
        Assert.Throws(Of ArgumentException)(Function() New GridSettings With {.Rows = 0}.Rectangles(New Size(10, 10)))
        Assert.Throws(Of ArgumentException)(Function() New GridSettings With {.Rows = 25, .Columns = 21}.Rectangles(New Size(1000, 1000)))
        Assert.Throws(Of ArgumentException)(Function() New GridSettings With {.Inset = 2}.Rectangles(New Size(16, 16)))

        ' Boxes whose tops differ by 1 pixel and whose heights differ by up to 3 pixels are still
        ' grouped into two rows of two.
        Dim suggested = GridSettings.Suggest({New Rectangle(0, 0, 10, 10), New Rectangle(20, 1, 10, 12), New Rectangle(0, 30, 10, 10), New Rectangle(20, 31, 10, 9)})
        Assert.Equal(2, suggested.Rows)
        Assert.Equal(2, suggested.Columns)
        ' Three boxes, one short of a 2 × 2 layout, get no suggestion.
        Assert.Null(GridSettings.Suggest({New Rectangle(0, 0, 10, 10), New Rectangle(20, 0, 10, 10), New Rectangle(0, 30, 10, 10)}))
    End Sub
End Class
