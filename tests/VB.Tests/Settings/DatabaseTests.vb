Imports System.IO

Namespace SettingsArea

    ''' <summary>I1: the database version check, backup and restore, and the upgrade scripts of My.Resources, through the SQL Server stand-in.
    ''' Backups and upgrades run on a scratch database of their own.</summary>
    <Collection("Settings")>
    Public Class DatabaseTests
        Implements IDisposable

        Private ReadOnly mSaved As (String, String, String) = (gConn, gSQLDatabaseName, gInsightSystemPath)
        Private ReadOnly mName As String = "InsightT" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), mName)

        Public Sub New()
            gConn = BatchRun.Conn
        End Sub

        ''' <summary>Makes the scratch database at version 5.10 and points InsightCommon at it.</summary>
        Private Sub Scratch()
            Sql("CREATE DATABASE " & mName)
            Sql("CREATE TABLE " & mName & ".tblDatabaseVersion (ID INT AUTO_INCREMENT PRIMARY KEY, Version VARCHAR(10) NOT NULL, UpdatedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP)")
            Sql("INSERT INTO " & mName & ".tblDatabaseVersion (Version) VALUES ('5.10')")
            Directory.CreateDirectory(mFolder)
            gConn = BatchRun.Conn.Replace("Database=Insight;", "Database=" & mName & ";")
            gSQLDatabaseName = mName
            gInsightSystemPath = mFolder
        End Sub

        Private Function Versions() As String
            Return CStr(Sql("SELECT GROUP_CONCAT(Version ORDER BY ID SEPARATOR ',') FROM " & mName & ".tblDatabaseVersion"))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If gSQLDatabaseName = mName Then Sql("DROP DATABASE IF EXISTS " & mName)
            If Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
            gConn = mSaved.Item1 : gSQLDatabaseName = mSaved.Item2 : gInsightSystemPath = mSaved.Item3
        End Sub

        <Fact>
        Public Sub I1_VersionCheck_PassesAnOlderOrEqualDatabase_AndRefusesANewerOne()
            Dim current = CStr(Sql("SELECT Version FROM tblDatabaseVersion ORDER BY UpdatedDate DESC, ID DESC LIMIT 1"))
            Assert.True(CommonFormsubs.TestSQLConnectionAndCheckDBVersion(current))
            Assert.Equal(CDec(current), gDatabaseVersion)
            Assert.True(CommonFormsubs.TestSQLConnectionAndCheckDBVersion("99.0"))
            Assert.False(CommonFormsubs.TestSQLConnectionAndCheckDBVersion("5.0"))
            Assert.False(CommonFormsubs.TestSQLConnectionAndCheckDBVersion("not a version"))
        End Sub

        <Fact>
        Public Sub I1_BackupThenRestore_BringsTheDatabaseBack()
            Scratch()
            Assert.True(CommonFormsubs.BackupDatabase("DB_510_511"))
            Assert.True(File.Exists(Path.Combine(mFolder, "DBUpdate_DB_510_511" & mName & ".bak")))
            Sql("INSERT INTO " & mName & ".tblDatabaseVersion (Version) VALUES ('9.99')")
            Sql("CREATE TABLE " & mName & ".tblExtra (ID INT)")
            Assert.True(CommonFormsubs.RestoreDatabase("DB_510_511"))
            Assert.Equal("5.10", Versions())
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = @p0 AND TABLE_NAME = 'tblExtra'", mName)))
            Dim missing = Assert.ThrowsAny(Of Exception)(Function() CommonFormsubs.RestoreDatabase("DB_511_512"))
            Assert.StartsWith("Problem Restoring Database. Unable to locate SQL Backup File :", missing.Message)
        End Sub

        <Fact>
        Public Sub UpgradeScripts_MoveTheVersionOn_AndAFailedOneRestoresItsBackup()
            Scratch()
            CommonFormsubs.BackupDatabase("DB_510_511")
            Assert.True(CommonFormsubs.UpdateDatabase("DB_510_511"))
            Assert.Equal("5.10,5.11", Versions())
            CommonFormsubs.BackupDatabase("DB_511_512")
            Sql("RENAME TABLE " & mName & ".tblDatabaseVersion TO " & mName & ".tblOldVersion")
            Dim failed = Assert.ThrowsAny(Of Exception)(Function() CommonFormsubs.UpdateDatabase("DB_511_512"))
            Assert.StartsWith("Unable to update Database using DB_511_512", failed.Message)
            Assert.Equal("5.10,5.11", Versions())
        End Sub

        <Fact>
        Public Sub PerformDBUpdates_FromAVersionWithoutAScript_IsRefused()
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() CommonFormsubs.PerformDBUpdates(5.2D, 5.3D))
            Assert.Equal("No Option exists to update Database from version 5.2 to 5.3", ex.Message)
        End Sub

    End Class

End Namespace
