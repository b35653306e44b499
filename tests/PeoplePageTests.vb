Imports System.IO
Imports Xunit

''' <summary>Each job of Default.aspx, driven over HTTP on a fresh copy of the site.</summary>
Public Class PeoplePageTests

    ''' <summary>
    ''' Each entry is "Last First Date", as People() reports a row, in last-name order; the tests
    ''' below compare whole grids against it.
    ''' </summary>
    Private Shared ReadOnly Samples As String() = {"Doe John 12-Mar-1966", "Falls Angelina 08-Nov-1991", "Smith Fred 15-Aug-2015"}

    ''' <summary>
    ''' Name finds the insert row's inputs by their grid control IDs, so Add only works while that
    ''' row is on the page.
    ''' </summary>
    Private Shared Sub Add(site As Site, last As String, first As String, dob As String)
        site.Post(site.Name("btnInsert"), site.Name("sLastName"), last, site.Name("sFirstName"), first, site.Name("sDOB"), dob)
    End Sub

    <Fact>
    Public Sub FirstRequestShowsTheSamplePeopleOnce()
        Using site As New Site
            Assert.Equal(Samples, site.People())
            ' The constructor already made one GET; a second request that still shows three rows
            ' proves the samples are stored once, not per request.
            site.Get()
            Assert.Equal(Samples, site.People())
        End Using
    End Sub

    <Fact>
    Public Sub AddShowsThePersonInLastNameOrderAndANonDateAsEmpty()
        Using site As New Site
            Add(site, "Brown", "Ann", "02-Jan-1990")
            Assert.Equal("Item added successfully.", site.Message())
            Add(site, "Able", "Zed", "not a date")
            ' Last names sort Able, Brown, Doe, Falls, Smith; the date that will not parse is
            ' stored empty, and People trims the trailing space, giving "Able Zed".
            Assert.Equal({"Able Zed", "Brown Ann 02-Jan-1990"}.Concat(Samples), site.People())
        End Using
    End Sub

    <Fact>
    Public Sub EditShowsTheRowsValuesAndCancelChangesNothing()
        Using site As New Site
            ' Index 1 is the second row's Edit link, which is Falls.
            site.Post(site.Link("Edit", 1))
            Assert.Equal({"Falls", "Angelina", "08-Nov-1991"}, {site.Value("sLastName"), site.Value("sFirstName"), site.Value("sDOB")})
            ' During an edit the insert inputs are not rendered, so Name returns "".
            Assert.Equal("", site.Name("btnInsert"))
            site.Post(site.Link("Cancel"))
            Assert.Equal(Samples, site.People())
            Assert.NotEqual("", site.Name("btnInsert"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateStoresTheNewValues()
        Using site As New Site
            site.Post(site.Link("Edit", 1))
            site.Post(site.Link("Update"), site.Name("sLastName"), "Adams", site.Name("sFirstName"), "Angie", site.Name("sDOB"), "09-Dec-1992")
            Assert.Equal("Item updated successfully.", site.Message())
            Assert.Equal({"Adams Angie 09-Dec-1992", Samples(0), Samples(2)}, site.People())
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesThePerson()
        Using site As New Site
            ' Index 1 deletes the second row, Falls.
            site.Post(site.Name("btnDelete", 1))
            Assert.Equal("Item deleted successfully.", site.Message())
            Assert.Equal({Samples(0), Samples(2)}, site.People())
        End Using
    End Sub

    <Fact>
    Public Sub PagerShowsOnlyPastOnePageAndDeleteGoesBackToTheFirst()
        Using site As New Site
            ' Three people fit on one page, so there is no next link.
            Assert.Equal("", site.Link("&gt;"))
            For i = 1 To 8
                Add(site, "Z" & i, "F" & i, "")
            Next
            Dim firstPage = site.People()
            ' Three samples plus eight added make 11 people; Z1 to Z8 sort after Smith, so page
            ' one holds ten rows and page two holds only Z8.
            Assert.Equal(10, firstPage.Count)
            site.Post(site.Link("&gt;"))
            Assert.Equal({"Z8 F8"}, site.People())
            site.Post(site.Link("&lt;"))
            Assert.Equal(firstPage, site.People())
            site.Post(site.Link("&gt;"))
            ' Deleting the only row on page two leaves ten people, one page.
            site.Post(site.Name("btnDelete"))
            Assert.Equal(firstPage, site.People())
            Assert.Equal("", site.Link("&gt;"))
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseErrorsAreShownAndLogged()
        Using site As New Site("not a database")
            Assert.Equal("Error creating SQLite databsae", site.Message())
            Assert.Contains("CreateTable", site.Log())
        End Using
        Using site As New Site
            ' The database is corrupted after startup, so only the add fails.
            File.WriteAllText(Path.Combine(site.Folder, "classdemo.db"), "not a database")
            Add(site, "Brown", "Ann", "02-Jan-1990")
            Assert.Equal("There has been an error adding this item.", site.Message())
            Assert.Contains("AddPeople", site.Log())
        End Using
    End Sub

End Class
