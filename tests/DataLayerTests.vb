Imports DBCommon
Imports Xunit

' D11, D12: coded errors, logs and the server config.
Public Class ErrorAndConfigTests

    <Fact>
    Public Sub CodedErrorShowsItsText()
        Assert.Equal("生成关键字时发生错误！", New ACException(Sys.Params(), "01.001.00008").Message)
        Assert.Equal("The error code is not fount!", New ACException(Sys.Params(), "09.999.99999").Message)
        Dim p() As String = Sys.Params()
        p(3) = "/nonexistent"
        Assert.Equal("The error resource file is not found!", New ACException(p, "01.001.00008").Message)
    End Sub

    <Fact>
    Public Sub ServerConfigGivesTheConnectionString()
        Assert.Equal(Sys.Db, DbUtil.GetBaseDbConStr(Sys.Params()))
        Dim ex = Assert.Throws(Of ACException)(Function() ServerConfig.ReadSysConfig(Sys.Params(), "NoSuchSection"))
        Assert.StartsWith("系统配置文件{1}没有配置节点段{2}！", ex.Message)
    End Sub

    <Fact>
    Public Sub MissingConfigRaisesItsCode()
        Dim name As String = ServerConfig.FileName
        ServerConfig.FileName = "_Cfg\\Missing.config"
        Try
            Dim ex = Assert.Throws(Of ACException)(Function() ServerConfig.ReadSysConfig(Sys.Params(), "DBConnect"))
            Assert.StartsWith("系统配置文件{1}不存在！", ex.Message)
        Finally
            ServerConfig.FileName = name
        End Try
    End Sub

End Class
