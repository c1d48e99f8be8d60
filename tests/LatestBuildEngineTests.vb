Imports System.IO
Imports Lanreria.SourceWatch.Server
Imports Xunit

''' <summary>
''' The build number kept in LatestBuild.xml beside the server's assembly.
''' </summary>
Public Class LatestBuildEngineTests
    ''' <summary>
    ''' Deleting this file resets the stored build number to none.
    ''' </summary>
    Private ReadOnly _file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LatestBuild.xml")

    <Fact()> Public Sub GetNewBuildStartsAtOneAndCountsOn()
        File.Delete(_file)
        ' With no file, GetNewBuild gives 1 and then 2, and GetLatestBuild reads back 2 without
        ' advancing it.
        Assert.Equal(1L, LatestBuildEngine.GetNewBuild().Number)
        Assert.Equal(2L, LatestBuildEngine.GetNewBuild().Number)
        Assert.Equal(2L, LatestBuildEngine.GetLatestBuild().Number)
    End Sub

    <Fact()> Public Sub GetLatestBuildThrowsWithoutFile()
        File.Delete(_file)
        ' ThrowsAny also accepts subclasses such as FileNotFoundException.
        Assert.ThrowsAny(Of IOException)(Function() LatestBuildEngine.GetLatestBuild())
    End Sub
End Class
