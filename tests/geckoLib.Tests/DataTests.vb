Imports gecko.Lib.Data

Public Class DataTests
    <Fact>
    Public Sub SqlTextFunctions()
        Assert.Equal(" Like '%abc'", Db.CreateSearchLike("*abc"))
        Assert.Equal(" Like '%abc%'", Db.CreateSearchLike("*abc*"))
        Assert.DoesNotContain("Provider", Db.RemoveProviderFromConnectString("Provider=SQLOLEDB;Data Source=127.0.0.1,1;Initial Catalog=x"))
    End Sub
End Class
