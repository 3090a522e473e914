''' <summary>
''' Checks LinkedUsers and NetBillingZones, which keep their entries in a String array passed ByRef
''' and, in some overloads, also write them to the database. Every test gets a freshly built
''' database seeded with the site, plus a second tenant T2 that owns zone Z3, so a linked user has a
''' zone to take. The short overloads are tested as in-memory lookups on pipe-separated entries. The
''' longer Add overloads are tested against the rows they write, then Initialize must rebuild the
''' same entries from the tables, and Delete or DeleteLink must remove both.
''' </summary>
Public Class LinkedListsTests
    Private ReadOnly db As New TestDatabase

    Public Sub New()
        db.SeedSite()
        ' T2 and Z3 give the linked-user test a second tenant, and the alternate user made for T2
        ' is expected to get Z3 as its only zone.
        db.Exec("INSERT INTO tbl_Tenant (fPK, fName) VALUES ('T2', 'Beta');" & _
                "INSERT INTO tbl_Zone (fPK, fName, fZoneNumber, rRate) VALUES ('Z3', 'Annex', 9, 'R1');" & _
                "INSERT INTO rel_Tenants_to_Zones VALUES ('T2', 'Z3');")
    End Sub

    <Fact>
    Public Sub LinkedUsers_ListLookups()
        ' The list starts as Nothing, and Add must create the array; Clear and DeleteLink set it
        ' back to Nothing once it is empty.
        Dim list() As String = Nothing
        ' Arguments are user PK, alternate PK, tenant PK, profile text and tenant name; no
        ' database rows are checked for this overload.
        LinkedUsers.Add(list, "U1", "ALT1", "T2", "Alice Smith (Acme)", "Beta")
        LinkedUsers.Add(list, "U1", "ALT2", "T3", "Alice Smith (Acme)", "Gamma")
        LinkedUsers.Add(list, "U9", "ALT3", "T2", "Bob (Beta)", "Beta")

        ' Find matches on the user and alternate pair, so ALT2 is U1's second entry, index 1; a
        ' pair that was never added gives -1.
        Assert.Equal(1, LinkedUsers.Find(list, "U1", "ALT2"))
        Assert.Equal(-1, LinkedUsers.Find(list, "U1", "ALT3"))
        Assert.Equal("Bob (Beta)", LinkedUsers.GetUserProfile(list, "U9"))
        ' An unknown user gives a placeholder profile rather than an empty string.
        Assert.Equal(" ?? (??)", LinkedUsers.GetUserProfile(list, "U5"))
        ' Both results join U1's entries in list order, each single-quoted and comma-separated;
        ' entries of other users are left out.
        Assert.Equal("'ALT1','ALT2'", LinkedUsers.GetLinkedLoginPKs(list, "U1", True))
        Assert.Equal("'T2','T3'", LinkedUsers.GetLinkedTenantPKs(list, "U1"))
        ' isLinked returns -1, VB's True as an Integer, when the user has an entry for the tenant,
        ' and 0 otherwise.
        Assert.Equal(-1, LinkedUsers.isLinked(list, "U1", "T3"))
        Assert.Equal(0, LinkedUsers.isLinked(list, "U9", "T3"))
        Assert.True(LinkedUsers.Clear(list))
        Assert.Null(list)
    End Sub

    <Fact>
    Public Sub LinkedUsers_AddCreatesTheAlternateUserAndInitializeReloadsIt()
        Dim list() As String = Nothing
        ' This Add creates an alternate user row for the tenant, links it to the tenant's zones
        ' and to U1 in rel_User_AlternateID, then appends the entry, whose second pipe field is
        ' the new key.
        Assert.True(LinkedUsers.Add(list, "U1", "T2", "Alice Smith (Acme)", "Alice", "Smith", "Beta", False))
        Dim altPK As String = list(0).Split("|"c)(1)
        Dim alt As DataRow = db.Rows("SELECT * FROM tbl_User WHERE fPK = @p0", altPK).Rows(0)
        Assert.Equal("Smith (alt)", alt("fLastName"))
        ' The alternate's login is its key without the first two characters, the same rule
        ' User.Create applies to indirect users.
        Assert.Equal(altPK.Substring(2), alt("fLogin"))
        Assert.Equal(True, db.Scalar("SELECT fIndirectLogin FROM tbl_User WHERE fPK = @p0", altPK))
        Assert.Equal("Z3", db.Scalar("SELECT rZone FROM rel_Users_to_Zones WHERE rUser = @p0", altPK))
        Assert.Equal(1L, db.Scalar("SELECT COUNT(*) FROM rel_User_AlternateID WHERE rUser = 'U1' AND rAlternate = @p0", altPK))
        ' Already linked to that tenant: nothing more is made.
        Assert.True(LinkedUsers.Add(list, "U1", "T2", "Alice Smith (Acme)", "Alice", "Smith", "Beta", False))
        ' A repeat Add for the same user and tenant reports success without growing the list.
        Assert.Equal(1, list.Length)

        Dim reloaded() As String = Nothing
        Assert.True(LinkedUsers.Initialize(reloaded))
        ' The rebuilt entry must match Add's format: user, alternate, profile, tenant PK, tenant
        ' name.
        Assert.Equal("U1|" & altPK & "|Alice Smith (Acme)|T2|Beta", Assert.Single(reloaded))

        ' DeleteLink works by user and tenant; the alternate's row stays but is flagged deleted.
        Assert.True(LinkedUsers.DeleteLink(reloaded, "U1", "T2"))
        Assert.Null(reloaded)
        Assert.Equal(True, db.Scalar("SELECT fDeleted FROM tbl_User WHERE fPK = @p0", altPK))
        ' After that soft delete Initialize finds no live link, returns True and leaves the list
        ' Nothing.
        Assert.True(LinkedUsers.Initialize(reloaded))
        Assert.Null(reloaded)
        Assert.False(LinkedUsers.Delete(reloaded, "U1", altPK))
    End Sub

    <Fact>
    Public Sub LinkedUsers_AddUndoesItsStepsWhenTheLinkCannotBeStored()
        ' With the link table gone, storing the link fails, and the counts below expect Add to
        ' remove what it had written: only U1 and its two zone rows from SeedSite remain.
        db.Exec("DROP TABLE rel_User_AlternateID")
        Dim list() As String = Nothing
        Assert.False(LinkedUsers.Add(list, "U1", "T2", "Alice Smith (Acme)", "Alice", "Smith", "Beta", False))
        Assert.Null(list)
        Assert.Equal(1L, db.Scalar("SELECT COUNT(*) FROM tbl_User"))
        Assert.Equal(2L, db.Scalar("SELECT COUNT(*) FROM rel_Users_to_Zones"))
        ' The failure is reported as LinkedUsers.CurrentError text, not as an exception.
        Assert.Equal("Error processing request (#3207)", LinkedUsers.CurrentError)
    End Sub

    <Fact>
    Public Sub NetBillingZones_ListLookups()
        Dim list() As String = Nothing
        ' An entry needs two zone PK and label pairs; with one pair Add returns -1 and stores
        ' nothing, as the next Add getting index 0 shows.
        Assert.Equal(-1, NetBillingZones.Add(list, "Z2|#7 Office", False))
        Assert.Equal(0, NetBillingZones.Add(list, "Z2|#7 Office|Z1|#3 Lobby", False))
        Assert.Equal(1, NetBillingZones.Add(list, "Z3|#9 Annex|Z1|#3 Lobby", False))
        ' Adding an entry already present returns its existing index and does not grow the list.
        Assert.Equal(0, NetBillingZones.Add(list, "Z2|#7 Office|Z1|#3 Lobby", False))
        Assert.Equal(2, NetBillingZones.Count(list))
        Assert.Equal(1, NetBillingZones.Find(list, "Z3|#9 Annex|Z1|#3 Lobby"))
        ' Find compares whole entry strings, so a bare zone PK matches nothing.
        Assert.Equal(-1, NetBillingZones.Find(list, "Z3"))
        Assert.Equal("Z3|#9 Annex|Z1|#3 Lobby", NetBillingZones.getItem(list, 1))
        ' An index past the end gives an empty string, and Count of Nothing gives 0.
        Assert.Equal("", NetBillingZones.getItem(list, 2))
        Assert.Equal(0, NetBillingZones.Count(Nothing))
    End Sub

    <Fact>
    Public Sub NetBillingZones_AddStoresTheLinkAndInitializeAndDeleteFollowIt()
        Dim list() As String = Nothing
        ' Without the False argument Add also stores the pair, the first zone as rLightsOnlyZone
        ' and the second as rCombinedZone.
        Assert.Equal(0, NetBillingZones.Add(list, "Z2|#7 Office|Z1|#3 Lobby"))
        Assert.Equal(1L, db.Scalar("SELECT COUNT(*) FROM rel_Zone_NetBilling WHERE rLightsOnlyZone = 'Z2' AND rCombinedZone = 'Z1'"))

        Dim reloaded() As String = Nothing
        Assert.True(NetBillingZones.Initialize(reloaded))
        Assert.Equal("Z2|#7 Office|Z1|#3 Lobby", Assert.Single(reloaded))

        ' Delete takes an index; one past the end fails, and removing the only entry deletes its
        ' row and sets the list to Nothing.
        Assert.False(NetBillingZones.Delete(reloaded, 1))
        Assert.True(NetBillingZones.Delete(reloaded, 0))
        Assert.Null(reloaded)
        Assert.Equal(0L, db.Scalar("SELECT COUNT(*) FROM rel_Zone_NetBilling"))
    End Sub
End Class
