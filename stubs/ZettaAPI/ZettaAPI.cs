// Stand-in for ZettaAPI: the client side of the Zetta automation system's interface, with just
// what 005_LuaEngine's ZettaClientDataChannel calls. The Zetta host program is not rebuilt here;
// this stand-in talks a plain line protocol to it over TCP, one JSON object per line:
//   client -> host  {"Type":"Login","Username":"..","Password":".."}
//   host -> client  {"Type":"Login","Success":true,"Sites":[{"Id":1,"Name":"FM"}]}
//   host -> client  one object per event, e.g. {"Type":"AssetOnAir","SiteId":1,"Title":".."}
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ZettaAPI.AbstractionModel;

namespace ZettaAPI.AbstractionModel
{
    public class Site
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    /// <summary>One event from the host: its Type, the site it concerns and the whole line.</summary>
    public class ZettaEvent
    {
        public string Type { get; set; }
        public int SiteId { get; set; }
        public string Json { get; set; }
    }
}

namespace ZettaAPI
{
    public class ZettaClient : IDisposable
    {
        private readonly TcpClient client = new TcpClient();
        private StreamReader reader;

        /// <summary>The sites the host runs, as it answered the login.</summary>
        public List<Site> Sites { get; } = new List<Site>();
        public bool Connected => client.Client?.Connected ?? false; // a failed connect drops the socket

        /// <summary>Connects and logs in; throws UnauthorizedAccessException when the host refuses.</summary>
        public void Login(string host, int port, string username, string password)
        {
            client.Connect(host, port);
            NetworkStream stream = client.GetStream();
            reader = new StreamReader(stream, Encoding.UTF8);
            byte[] login = Encoding.UTF8.GetBytes(new JObject(new JProperty("Type", "Login"), new JProperty("Username", username), new JProperty("Password", password)).ToString(Formatting.None) + "\n");
            stream.Write(login, 0, login.Length);
            string line = reader.ReadLine();
            JObject answer = line == null ? null : JObject.Parse(line);
            if (answer == null || (string)answer["Type"] != "Login" || answer.Value<bool?>("Success") != true)
            {
                throw new UnauthorizedAccessException("Zetta host refused the login");
            }
            Sites.AddRange(answer["Sites"]?.ToObject<List<Site>>() ?? new List<Site>());
        }

        /// <summary>The next event; null when the host closes the connection.</summary>
        public ZettaEvent Read()
        {
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                if (line.Trim().Length == 0)
                {
                    continue;
                }
                JObject o = JObject.Parse(line);
                return new ZettaEvent { Type = (string)o["Type"], SiteId = o.Value<int?>("SiteId") ?? 0, Json = line };
            }
            return null;
        }

        public void Dispose()
        {
            client.Close();
        }
    }
}
