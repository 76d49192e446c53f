' Stand-in for the SMS provider: its message store, one <m> element per message and number in
' messages.xml under SmsDataFolder, and the one account of its Web.config.
Public Module Store
    Private ReadOnly Gate As New Object

    Function Setting(key As String) As String
        Return System.Configuration.ConfigurationManager.AppSettings(key)
    End Function

    Function Valid(user As String, pass As String) As Boolean
        Return user = Setting("SmsUsername") AndAlso pass = Setting("SmsPassword")
    End Function

    Function Price() As Double
        Return Double.Parse(Setting("SmsPrice"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Runs f on the stored messages under a lock, and saves them afterwards when asked.
    Function Use(Of T)(f As Func(Of XElement, T), Optional save As Boolean = False) As T
        SyncLock Gate
            Dim dir = If(Setting("SmsDataFolder"), "~/App_Data")
            If dir.StartsWith("~") Then dir = System.Web.Hosting.HostingEnvironment.MapPath(dir)
            IO.Directory.CreateDirectory(dir)
            Dim file = IO.Path.Combine(dir, "messages.xml")
            Dim root = If(IO.File.Exists(file), XElement.Load(file), <messages/>)
            Dim r = f(root)
            If save Then root.Save(file)
            Return r
        End SyncLock
    End Function

    ' Stores the message for each number, delivered at once (status 1), and returns the ids.
    ' body is the text, or for a pattern the <input> elements of its values.
    Function Add(user As String, from As String, numbers() As String, body As Object, Optional pattern As String = Nothing) As Long()
        Return Use(Function(root)
                       Dim id = root.<m>.Select(Function(m) CLng(m.@id)).DefaultIfEmpty(1000).Max()
                       Dim ids As New List(Of Long)
                       For Each n In numbers
                           id += 1
                           ids.Add(id)
                           root.Add(<m id=<%= id %> user=<%= user %> from=<%= from %> to=<%= n %> status="1" read="false" pattern=<%= pattern %>><%= body %></m>)
                       Next
                       Return ids.ToArray()
                   End Function, True)
    End Function

    Function Inputs(keys As IEnumerable(Of String), values As IEnumerable(Of String)) As XElement()
        Return keys.Zip(values, Function(k, v) <input key=<%= k %>><%= v %></input>).ToArray()
    End Function

    ' Delivery status of each id: the stored one, or 0 for an id not in the store.
    Function Statuses(ids As IEnumerable(Of String)) As Integer()
        Return Use(Function(root) ids.Select(Function(i) root.<m>.Where(Function(m) m.@id = i.Trim()).Select(Function(m) CInt(m.@status)).FirstOrDefault()).ToArray())
    End Function

    Function Sent(user As String) As Integer
        Return Use(Function(root) root.<m>.Count(Function(m) m.@user = user))
    End Function

    ' Inbox: messages to the account's line (SmsNumber); reading them marks them read.
    Function Messages(user As String, inbox As Boolean, from As String, index As Integer, count As Integer) As MessagesBL()
        Return Use(Function(root)
                       Dim rows = root.<m>.Where(Function(m) If(inbox, m.@to = Setting("SmsNumber"), m.@user = user) AndAlso (String.IsNullOrEmpty(from) OrElse m.@from = from)).Skip(index).Take(count).ToArray()
                       Dim r = rows.Select(Function(m) New MessagesBL With {.MsgID = CLng(m.@id), .Sender = m.@from, .Receiver = m.@to, .IsRead = CBool(m.@read),
                           .Body = If(m.@pattern Is Nothing, m.Value, m.@pattern & ": " & String.Join(", ", m.<input>.Select(Function(i) i.@key & "=" & i.Value)))}).ToArray()
                       If inbox Then rows.ToList().ForEach(Sub(m) m.@read = "true")
                       Return r
                   End Function, inbox)
    End Function
End Module

Public Class MessagesBL
    Public MsgID As Long
    Public Sender As String
    Public Receiver As String
    Public Body As String
    Public IsRead As Boolean
End Class
