// Stand-in for the Fenvirel messaging web API, written from the calls the Fenvirel.Notify client
// library makes; it is not the real service. This file is its resource side: accounts come from
// the data file (accounts.xml), messages are kept in memory for one run, and every answer is
// computed from the request and that state. Handshake ids, statuses and element names are the
// ones the client's enums and readers know.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace NotifyServer
{
    /// <summary>
    /// Answers each request through Handle, which holds a lock on the Api object for the whole
    /// call, authenticates the caller, dispatches any scheduled message whose time has passed,
    /// parses the body and hands it to Run, which picks the handler by resource path. A Fail thrown
    /// anywhere on that path becomes the returned handshake code with no data, malformed XML gives
    /// 1401, any other exception is written to standard error and gives 1403, and success gives 0.
    /// The accounts list and the messages dictionary are the state all handlers share; Settle
    /// changes an account's balance in place as destinations are added, re-costed or cancelled.
    /// Scheduled messages get no timer of their own and are only sent by Close, called from
    /// DispatchDue when a later request that passes authentication arrives, from the dispatch
    /// resource, or from Update when the new time is already due.
    /// </summary>
    class Fail : Exception
    {
        public readonly int Code;
        public Fail(int code) : base("handshake " + code) { Code = code; }
    }

    class Account
    {
        public string Login, Password, ApiKey, CurrencyCode, CurrencyName, CurrencyPriced;
        public decimal Balance, SmsPrice, VoicePrice;
        public XmlElement User;
        public TimeSpan Offset;
    }

    class Dest
    {
        public string To, Country, Id, Text;
        public string[] Values;
        public int Parts, Status;
        public decimal Cost;
        public DateTime? Submitted, Reported;
    }

    class Msg
    {
        public string Ref, Category, Text, Sender, WapUrl, Template, Audio, NotifyUrl, NotifyAccept, Offset, State;
        public int Type;
        public bool PsndOff;
        public DateTime? Schedule;
        public Account Owner;
        public List<Dest> Dests = new List<Dest>();
        public bool Voice { get { return Category == "voice"; } }
        public int CategoryId { get { return Category == "sms" ? 1 : Category == "voice" ? 2 : 3; } }
        public bool Personalised { get { return !Voice && !PsndOff && Api.Vars.IsMatch(Text ?? ""); } }
    }

    // A request body: the XML <request> element, or the fields and file parts of a form.
    class Body
    {
        public XmlElement Xml;
        public Dictionary<string, string> Form = new Dictionary<string, string>();
        public List<KeyValuePair<string, byte[]>> Files = new List<KeyValuePair<string, byte[]>>();

        public string Get(string path, string key) { return Get(Xml, path, key); }

        public string Get(XmlNode at, string path, string key)
        {
            if (Xml != null)
            {
                XmlNode n = at == null || path == null ? null : at.SelectSingleNode(path);
                return n == null ? null : n.InnerText;
            }
            string v;
            return key != null && Form.TryGetValue(key, out v) ? v : null;
        }
    }

    class Api
    {
        internal static readonly Regex Vars = new Regex(@"\{\$[A-Za-z_][A-Za-z0-9]+\}");
        const string DateFormat = "yyyy-MM-dd HH:mm:ss";
        const int MaxAudio = 5 * 1024 * 1024;
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        readonly List<Account> accounts = new List<Account>();
        readonly XmlElement general;
        readonly Dictionary<string, Msg> messages = new Dictionary<string, Msg>();
        int seq;

        public Api(string accountsFile)
        {
            var doc = new XmlDocument();
            doc.Load(accountsFile);
            general = (XmlElement)doc.SelectSingleNode("accounts/general");
            foreach (XmlElement a in doc.SelectNodes("accounts/account"))
            {
                var acct = new Account
                {
                    Login = a["login"].InnerText, Password = a["password"].InnerText, ApiKey = a["apiKey"].InnerText,
                    Balance = decimal.Parse(a["balance"].InnerText, Inv), CurrencyCode = a["currencyCode"].InnerText,
                    CurrencyName = a["currencyName"].InnerText, CurrencyPriced = a["currencyPriced"].InnerText,
                    SmsPrice = decimal.Parse(a["smsUnitPrice"].InnerText, Inv), VoicePrice = decimal.Parse(a["voiceUnitPrice"].InnerText, Inv),
                    User = a["user"]
                };
                string[] zone = acct.User["timeZone"].InnerText.Split('/');
                XmlNode city = general.SelectNodes("timeZones/region/city").Cast<XmlNode>().FirstOrDefault(n =>
                    n.ParentNode.Attributes["name"].Value == zone[0] && n.InnerText == zone[zone.Length - 1]);
                acct.Offset = city == null ? TimeSpan.Zero : ParseOffset(city.Attributes["offset"].Value, 1403);
                accounts.Add(acct);
            }
        }

        /// <summary>Answers one request to /v4/{resource}: the handshake id, and in data the inner XML of &lt;data&gt; (null: none).</summary>
        internal int Handle(string resource, string authorization, string contentType, byte[] body, out string data)
        {
            data = null;
            try
            {
                lock (this)
                {
                    Account a = Authenticate(authorization);
                    DispatchDue();
                    data = Run(resource, a, Read(contentType, body));
                    return 0;
                }
            }
            catch (Fail f) { data = null; return f.Code; }
            catch (XmlException) { data = null; return 1401; }
            catch (Exception e) { Console.Error.WriteLine(e); data = null; return 1403; }
        }

        string Run(string resource, Account a, Body b)
        {
            switch (resource)
            {
                case "auth": return "<settings>" + a.User.OuterXml + general.OuterXml + "</settings>";
                case "report/balance":
                    return "<balance>" + E("amount", a.Balance.ToString("0.00", Inv)) + E("currencyCode", a.CurrencyCode)
                        + E("currencyName", a.CurrencyName) + E("currencyPriced", a.CurrencyPriced) + "</balance>";
                case "message/sms/send": return Send(a, b, false);
                case "message/voice/send": return Send(a, b, true);
                case "report/message/delivery": return Report(a, b, false);
                case "report/message/delivery/destinations": return Report(a, b, true);
                case "message/scheduled/load": return Load(a, b);
                case "message/scheduled/destinations/load": return LoadDestinations(a, b);
                case "message/scheduled/update": return Update(a, b);
                case "message/scheduled/cancel": Close(Scheduled(a, b.Get("reference", "reference")), false); return null;
                case "message/scheduled/dispatch": Close(Scheduled(a, b.Get("reference", "reference")), true); return null;
                default: throw new Fail(1402);
            }
        }

        // "key <apikey>[ ls]" or "factor base64(login__::password)[ ls]".
        Account Authenticate(string header)
        {
            string[] p = (header ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (p.Length < 2 || (p[0] != "key" && p[0] != "factor")) throw new Fail(1201);
            Account a = null;
            if (p[0] == "key") a = accounts.Find(x => x.ApiKey == p[1]);
            else
            {
                string s;
                try { s = Encoding.UTF8.GetString(Convert.FromBase64String(p[1])); }
                catch (FormatException) { throw new Fail(1203); }
                int i = s.IndexOf("__::", StringComparison.Ordinal);
                if (i >= 0) a = accounts.Find(x => x.Login == s.Substring(0, i) && x.Password == s.Substring(i + 4));
            }
            if (a == null) throw new Fail(1203);
            return a;
        }

        // XML, URL-encoded or multipart; a gzbin label is base64 of gzip, and a body that is not is refused.
        static Body Read(string contentType, byte[] raw)
        {
            var b = new Body();
            string ct = contentType.Split(';')[0].Trim().ToLowerInvariant();
            if (raw.Length == 0) return b;
            if (ct == "multipart/form-data") { Multipart(raw, contentType, b); return b; }
            string text = Encoding.UTF8.GetString(raw);
            if (ct.Contains("gzbin")) text = Gunzip(text) ?? throw new Fail(1102);
            text = text.Replace("\uFEFF", "");
            if (ct == "application/xml" || ct == "application/vnd.fenvirel.zbm.gzbin+xml")
            {
                var doc = new XmlDocument { XmlResolver = null };
                doc.LoadXml(text);
                b.Xml = doc.DocumentElement;
            }
            else if (ct == "application/x-www-form-urlencoded" || ct == "application/vnd.fenvirel.zbm.gzbin+urlencoded")
            {
                foreach (string kv in text.Split('&'))
                {
                    int i = kv.IndexOf('=');
                    if (i > 0) b.Form[kv.Substring(0, i)] = Uri.UnescapeDataString(kv.Substring(i + 1).Replace('+', ' '));
                }
            }
            else throw new Fail(1102);
            return b;
        }

        static string Gunzip(string text)
        {
            try
            {
                using (var z = new GZipStream(new MemoryStream(Convert.FromBase64String(text.Trim())), CompressionMode.Decompress))
                using (var r = new StreamReader(z, Encoding.UTF8))
                    return r.ReadToEnd();
            }
            catch (Exception) { return null; }
        }

        // RFC 7578 form-data: fields go to Form, parts with a filename to Files. The Content-Type
        // header must give the boundary.
        static void Multipart(byte[] raw, string contentType, Body b)
        {
            Match bm = Regex.Match(contentType, "boundary=\"?([^\";]+)\"?", RegexOptions.IgnoreCase);
            if (!bm.Success) throw new Fail(1102);
            byte[] delim = Encoding.ASCII.GetBytes("--" + bm.Groups[1].Value.Trim());
            for (int pos = IndexOf(raw, delim, 0); pos >= 0;)
            {
                int start = pos + delim.Length;
                if (start + 1 < raw.Length && raw[start] == '-' && raw[start + 1] == '-') break;
                int next = IndexOf(raw, delim, start), end = next < 0 ? raw.Length : next;
                if (end > start && raw[end - 1] == '\n') end--;
                if (end > start && raw[end - 1] == '\r') end--;
                int headEnd = IndexOf(raw, Encoding.ASCII.GetBytes("\r\n\r\n"), start), skip = 4;
                if (headEnd < 0 || headEnd > end) { headEnd = IndexOf(raw, Encoding.ASCII.GetBytes("\n\n"), start); skip = 2; }
                if (headEnd >= 0 && headEnd <= end)
                {
                    string head = Encoding.UTF8.GetString(raw, start, headEnd - start);
                    Match name = Regex.Match(head, "[;\\s]name=\"?([^\";\\r\\n]*)", RegexOptions.IgnoreCase);
                    Match file = Regex.Match(head, "filename=\"?([^\";\\r\\n]*)", RegexOptions.IgnoreCase);
                    var content = new byte[Math.Max(0, end - headEnd - skip)];
                    Array.Copy(raw, headEnd + skip, content, 0, content.Length);
                    if (file.Success) b.Files.Add(new KeyValuePair<string, byte[]>(file.Groups[1].Value, content));
                    else if (name.Success) b.Form[name.Groups[1].Value] = Encoding.UTF8.GetString(content);
                }
                pos = next;
            }
        }

        static int IndexOf(byte[] data, byte[] what, int from)
        {
            for (int i = from; i <= data.Length - what.Length; i++)
            {
                int j = 0;
                while (j < what.Length && data[i + j] == what[j]) j++;
                if (j == what.Length) return i;
            }
            return -1;
        }

        // ---- sending ----

        string Send(Account a, Body b, bool voice)
        {
            var read = new List<KeyValuePair<Msg, List<Dest>>>();
            if (b.Xml != null)
                foreach (XmlElement m in b.Xml.SelectNodes("messages/message"))
                    read.Add(NewMessage(a, b, voice ? m.SelectSingleNode("message") ?? m : m,
                        m.SelectNodes("destinations/item").Cast<XmlElement>().Select(Item).ToList(), voice));
            else if (b.Form.Count > 0)
                read.Add(NewMessage(a, b, null, FormDests(b.Get(null, "to"), b.Get(null, "values"), ",", false), voice));
            if (read.Count == 0) throw new Fail(1503);

            var sb = new StringBuilder("<messages>");
            foreach (var r in read)
            {
                Msg m = r.Key;
                m.Ref = string.Format(Inv, "TPL-{0:yyyyMMdd}-{1:D4}", Now(a), ++seq);
                m.State = m.Schedule != null && Utc(m) > DateTime.UtcNow ? "scheduled" : "sent";
                messages[m.Ref] = m;
                foreach (Dest d in r.Value) Add(m, d);
                sb.Append(ReportXml(m, m.Dests, false));
            }
            return sb.Append("</messages>").ToString();
        }

        KeyValuePair<Msg, List<Dest>> NewMessage(Account a, Body b, XmlNode at, List<Dest> dests, bool voice)
        {
            var m = new Msg { Owner = a, Type = int.Parse(a.User["messageType"].InnerText, Inv), Category = voice ? "voice" : (b.Get(at, "category", "category") ?? "sms").ToLowerInvariant() };
            if (m.Category != "sms" && m.Category != "ussd" && !voice) throw new Fail(1503);
            SetProperties(m, b, at, 1503, 1503);
            if (!voice && string.IsNullOrEmpty(m.Text)) throw new Fail(1503);
            if (voice && b.Files.Count > 0)
            {
                byte[] audio = b.Files[0].Value;
                if (audio.Length == 0) throw new Fail(1505);
                if (audio.Length > MaxAudio) throw new Fail(1506);
                m.Audio = b.Files[0].Key;
            }
            if (voice && string.IsNullOrEmpty(m.Template) && m.Audio == null) throw new Fail(1505);
            if (dests.Count == 0) throw new Fail(1502);
            return new KeyValuePair<Msg, List<Dest>>(m, dests);
        }

        // Applies the message properties a send or an update carries; absent ones stay as they were.
        void SetProperties(Msg m, Body b, XmlNode at, int dateCode, int offsetCode)
        {
            string text = b.Get(at, "text", "text"), type = b.Get(at, "type", "type"), when = b.Get(at, "schedule/dateTime", "schedule");
            int t = m.Type;
            if (type != null && (!int.TryParse(type, NumberStyles.Integer, Inv, out t) || TypeInfo(t) == null)) throw new Fail(1503);
            DateTime dt = DateTime.MinValue;
            if (when != null && !DateTime.TryParseExact(when, DateFormat, Inv, DateTimeStyles.None, out dt)) throw new Fail(dateCode);
            string offset = when == null ? m.Offset : b.Get(at, "schedule/utcOffset", "utcOffset") ?? FormatOffset(m.Owner.Offset);
            if (offset != null) ParseOffset(offset, offsetCode);

            m.Type = t;
            if (text != null) { m.Text = text; m.PsndOff = string.Equals(b.Get(at, "isPsnd", "isPsnd"), "false", StringComparison.OrdinalIgnoreCase); }
            m.Sender = b.Get(at, "sender", "sender") ?? m.Sender;
            m.WapUrl = b.Get(at, "wapURL", "wapURL") ?? m.WapUrl;
            m.Template = b.Get(at, "template", "template") ?? m.Template;
            if (when != null) { m.Schedule = dt; m.Offset = offset; }
            string url = b.Get(at, "notify/url", "notifyUrl");
            if (url != null) { m.NotifyUrl = url; m.NotifyAccept = b.Get(at, "notify/accept", "notifyAccept"); }
        }

        static Dest Item(XmlElement it)
        {
            string[] values = it.SelectNodes("values/value").Cast<XmlNode>().Select(n => n.InnerText).ToArray();
            return new Dest { To = Text(it["to"]), Id = Text(it["id"]), Values = values.Length > 0 ? values : null };
        }

        static string Text(XmlNode n) { return n == null ? null : n.InnerText; }

        // Form destinations: "number[@id]" (or "id[@number]") joined by ",", value groups joined
        // by groupSep, each group's values by "__@", taken in order.
        static List<Dest> FormDests(string to, string values, string groupSep, bool idFirst)
        {
            string[] groups = values == null ? new string[0] : values.Split(new[] { groupSep }, StringSplitOptions.None);
            var list = new List<Dest>();
            foreach (string e in (to ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] p = e.Split(new[] { '@' }, 2);
                string second = p.Length > 1 ? p[1] : null;
                var d = idFirst ? new Dest { Id = p[0], To = second } : new Dest { To = p[0], Id = second };
                if (list.Count < groups.Length) d.Values = groups[list.Count].Split(new[] { "__@" }, StringSplitOptions.None);
                list.Add(d);
            }
            return list;
        }

        // Adds a destination to a stored message: message id (a custom one must be new in the
        // message: else 2131), route (2122 when the account has none for the number), status
        // 2104 or 2109, then its text, parts and cost.
        Dest Add(Msg m, Dest d)
        {
            if (string.IsNullOrEmpty(d.Id))
                do d.Id = Guid.NewGuid().ToString("N").Substring(0, 12); while (Find(m, d.Id) != null);
            else if (Find(m, d.Id) != null) d.Status = 2131;
            bool routed = Route(m.Owner, d);
            if (d.Status == 0) d.Status = !routed ? 2122 : m.State == "scheduled" ? 2104 : 2109;
            m.Dests.Add(d);
            Settle(m, d);
            if (d.Status != 2104) d.Submitted = Now(m.Owner);
            return d;
        }

        // Normalises the number to dial code + national part and finds the account's route for it.
        static bool Route(Account a, Dest d)
        {
            string n = Regex.Replace(d.To ?? "", "[^0-9]", "");
            n = n.StartsWith("00") ? n.Substring(2) : n.StartsWith("0") ? n.Substring(1) : n;
            XmlElement def = a.User["defDestination"];
            if (n.Length >= int.Parse(def["minNumLen"].InnerText) && n.Length <= int.Parse(def["maxNumLen"].InnerText))
                n = def["dialCode"].InnerText + n;
            d.To = n;
            d.Country = null;
            foreach (XmlElement f in a.User.SelectNodes("routeFilters/filter"))
            {
                string dial = f["dialCode"].InnerText;
                if (!n.StartsWith(dial)) continue;
                string national = n.Substring(dial.Length);
                if (national.Length < int.Parse(f["cnum_minlen"].InnerText) || national.Length > int.Parse(f["cnum_maxlen"].InnerText)) continue;
                if (Whole(f["networksFilter"].InnerText, national)
                    || (f["usesAreaCodes"].InnerText.ToLowerInvariant() == "true" && Whole(f["areaCodesFilter"].InnerText, national)))
                {
                    d.Country = f["countryCode"].InnerText.ToLowerInvariant();
                    return true;
                }
            }
            return false;
        }

        static bool Whole(string pattern, string national)
        {
            return pattern == "" || pattern.ToLowerInvariant() == "null" || Regex.IsMatch(national, "^(?:" + pattern + ")$");
        }

        // Text and parts of a destination, and its cost taken from (or given back to) the balance;
        // a destination waiting or submitted that the balance cannot pay is rejected (2121).
        void Settle(Msg m, Dest d)
        {
            bool live = d.Status == 2104 || d.Status == 2109;
            d.Text = m.Voice ? null : m.Personalised ? Fill(m.Text, d.Values) : m.Text;
            d.Parts = !live ? 0 : m.Voice ? 1 : Parts(d.Text, m.Type);
            decimal cost = d.Parts * (m.Voice ? m.Owner.VoicePrice : m.Owner.SmsPrice);
            if (cost - d.Cost > m.Owner.Balance) { d.Status = 2121; d.Parts = 0; cost = 0; }
            m.Owner.Balance -= cost - d.Cost;
            d.Cost = cost;
        }

        // As the client's preview: the value at index i replaces every copy of the variable found
        // at place i, in turn, so a repeated variable keeps the value of its first place.
        static string Fill(string text, string[] values)
        {
            if (values == null) return text;
            MatchCollection vars = Vars.Matches(text);
            for (int i = 0; i < vars.Count && i < values.Length; i++) text = text.Replace(vars[i].Value, values[i]);
            return text;
        }

        XmlElement TypeInfo(int type)
        {
            return general.SelectNodes("messageTypes/type").Cast<XmlElement>().FirstOrDefault(t => t["id"].InnerText == type.ToString(Inv));
        }

        int Parts(string text, int type)
        {
            XmlElement t = TypeInfo(type);
            int single = int.Parse(t["singleLen"].InnerText), concat = int.Parse(t["concatLen"].InnerText), len = (text ?? "").Length;
            return len <= single ? 1 : (len + concat - 1) / concat;
        }

        static Dest Find(Msg m, string id) { return m.Dests.FirstOrDefault(d => d.Id == id); }

        // ---- reports ----

        string Report(Account a, Body b, bool byIds)
        {
            Msg m = Lookup(a, b.Get("reference", "reference"), 1501);
            List<Dest> ds = m.Dests;
            if (byIds)
            {
                IEnumerable<string> ids = b.Xml != null
                    ? b.Xml.SelectNodes("destinations/item/id").Cast<XmlNode>().Select(n => n.InnerText)
                    : (b.Get(null, "to") ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                ds = ids.Select(id => Find(m, id) ?? throw new Fail(1805)).ToList();
                if (ds.Count == 0) throw new Fail(1502);
            }
            // A submitted destination is delivered by the time it is asked for.
            foreach (Dest d in ds.Where(x => x.Status == 2109)) { d.Status = 2110; d.Reported = Now(a); }
            return "<messages>" + ReportXml(m, ds, true) + "</messages>";
        }

        Msg Lookup(Account a, string reference, int code)
        {
            Msg m;
            if (reference == null || !messages.TryGetValue(reference, out m) || m.Owner != a) throw new Fail(code);
            return m;
        }

        static string ReportXml(Msg m, List<Dest> ds, bool delivery)
        {
            var sb = new StringBuilder("<message>");
            sb.Append(E("batch", m.Ref)).Append(E("reference", m.Ref)).Append(E("category", m.Category));
            if (m.Voice) sb.Append(E("template", m.Template ?? m.Audio));
            else sb.Append(E("text", m.Text)).Append(E("type", m.Type));
            sb.Append(E("sender", m.Sender)).Append(E("personalised", m.Personalised ? "true" : "false"))
              .Append(E("delivery", delivery ? "true" : "false")).Append(E("destinationsCount", ds.Count));
            if (ds.Count > 0)
            {
                sb.Append("<destinations>");
                foreach (Dest d in ds)
                    sb.Append("<item>").Append(E("to", d.To)).Append(E("country", d.Country)).Append(E("messageId", d.Id))
                      .Append(E("message", d.Text)).Append("<status><id>").Append(d.Status).Append("</id></status>")
                      .Append("<validation><id>2401</id></validation>").Append(E("messageCount", d.Parts))
                      .Append(E("submitDateTime", Date(d.Submitted))).Append(E("reportDateTime", Date(d.Reported))).Append("</item>");
                sb.Append("</destinations>");
            }
            return sb.Append("</message>").ToString();
        }

        // ---- scheduled messages ----

        // A stored message still waiting: unknown 1804, cancelled 1802, never scheduled 1803, sent 1801.
        Msg Scheduled(Account a, string reference)
        {
            Msg m = Lookup(a, reference, 1804);
            if (m.State == "cancelled") throw new Fail(1802);
            if (m.Schedule == null) throw new Fail(1803);
            if (m.State != "scheduled") throw new Fail(1801);
            return m;
        }

        // Dispatch sends the waiting destinations now; cancel gives their cost back.
        void Close(Msg m, bool dispatch)
        {
            m.State = dispatch ? "sent" : "cancelled";
            foreach (Dest d in m.Dests.Where(x => x.Status == 2104))
            {
                d.Status = dispatch ? 2109 : 2102;
                if (dispatch) d.Submitted = Now(m.Owner);
                else Settle(m, d);
            }
        }

        void DispatchDue()
        {
            foreach (Msg m in messages.Values.Where(x => x.State == "scheduled" && Utc(x) <= DateTime.UtcNow).ToList()) Close(m, true);
        }

        string Load(Account a, Body b)
        {
            string reference = b.Get("reference", "reference");
            IEnumerable<Msg> list;
            if (reference != null) list = new[] { Scheduled(a, reference) };
            else
            {
                string cat = b.Get("category", "category"), offset = b.Get("dateTime/utcOffset", "utcoffset");
                int c = 0;
                if (cat != null && (!int.TryParse(cat, out c) || c < 1 || c > 3)) throw new Fail(1806);
                TimeSpan o = offset == null ? a.Offset : ParseOffset(offset, 1808);
                DateTime? from = Bound(b.Get("dateTime/from", "from"), o), to = Bound(b.Get("dateTime/to", "to"), o);
                list = messages.Values.Where(m => m.Owner == a && m.State == "scheduled" && (c == 0 || m.CategoryId == c)
                    && (from == null || Utc(m) >= from) && (to == null || Utc(m) <= to)).OrderBy(m => Utc(m));
            }
            var sb = new StringBuilder();
            foreach (Msg m in list)
            {
                sb.Append("<message>").Append(E("reference", m.Ref)).Append(E("category", m.CategoryId));
                if (m.Voice) sb.Append(E("template", m.Template));
                else sb.Append(E("text", m.Text)).Append(E("type", m.Type)).Append(E("isPsnd", m.Personalised ? "true" : null)).Append(E("wapURL", m.WapUrl));
                sb.Append(E("sender", m.Sender)).Append("<schedule>").Append(E("dateTime", Date(m.Schedule))).Append(E("utcOffset", m.Offset)).Append("</schedule>");
                if (m.NotifyUrl != null) sb.Append("<notify>").Append(E("url", m.NotifyUrl)).Append(E("accept", m.NotifyAccept)).Append("</notify>");
                sb.Append("</message>");
            }
            return sb.Length == 0 ? "" : "<messages>" + sb + "</messages>";
        }

        // A load bound in the given offset, as UTC; 0001-01-01 00:00:00 (or none) is open.
        static DateTime? Bound(string value, TimeSpan offset)
        {
            DateTime d;
            if (value == null) return null;
            if (!DateTime.TryParseExact(value, DateFormat, Inv, DateTimeStyles.None, out d)) throw new Fail(1807);
            return d == DateTime.MinValue ? (DateTime?)null : d - offset;
        }

        string LoadDestinations(Account a, Body b)
        {
            Msg m = Scheduled(a, b.Get("reference", "reference"));
            var sb = new StringBuilder();
            foreach (Dest d in m.Dests.Where(x => x.Status == 2104))
            {
                sb.Append("<item>").Append(E("to", d.To)).Append(E("messageId", d.Id));
                if (d.Values != null && d.Values.All(v => v.Length > 0))
                    sb.Append("<values>").Append(string.Concat(d.Values.Select(v => E("value", v)))).Append("</values>");
                sb.Append("</item>");
            }
            return sb.Length == 0 ? "" : "<destinations>" + sb + "</destinations>";
        }

        // New properties, then deletes (2103), updates and adds; answers the changed destinations.
        string Update(Account a, Body b)
        {
            Msg m = Scheduled(a, b.Get("reference", "reference"));
            XmlNode at = b.Xml == null ? null : b.Xml.SelectSingleNode("message") ?? b.Xml;
            List<Dest> deletes = Changes(b, "delete", true), updates = Changes(b, "update", true), adds = Changes(b, "add", false);
            foreach (Dest x in deletes.Concat(updates))
                if (Find(m, x.Id) == null || Find(m, x.Id).Status != 2104) throw new Fail(1805);
            SetProperties(m, b, at, 1807, 1808);

            var changed = new List<Dest>();
            foreach (Dest x in deletes)
            {
                Dest d = Find(m, x.Id);
                d.Status = 2103;
                changed.Add(d);
            }
            foreach (Dest x in updates)
            {
                Dest d = Find(m, x.Id);
                if (d.Status != 2104) continue;
                if (x.To != null) { d.To = x.To; if (!Route(a, d)) d.Status = 2122; }
                if (x.Values != null) d.Values = x.Values;
                changed.Add(d);
            }
            foreach (Dest x in adds) changed.Add(Add(m, x));
            foreach (Dest d in m.Dests) Settle(m, d);
            if (Utc(m) <= DateTime.UtcNow) Close(m, true);
            return "<messages>" + ReportXml(m, changed, false) + "</messages>";
        }

        // XML <destinations><add|update|delete><item>…; form to-add ("number@id"), to-update
        // ("id@number"), to-delete (ids), with values-add / values-update groups joined by "__#".
        static List<Dest> Changes(Body b, string kind, bool idFirst)
        {
            if (b.Xml != null) return b.Xml.SelectNodes("destinations/" + kind + "/item").Cast<XmlElement>().Select(Item).ToList();
            return FormDests(b.Get(null, "to-" + kind), b.Get(null, "values-" + kind), "__#", idFirst);
        }

        // ---- helpers ----

        static DateTime Now(Account a) { return DateTime.UtcNow + a.Offset; }

        static DateTime Utc(Msg m) { return m.Schedule.Value - ParseOffset(m.Offset, 1808); }

        static TimeSpan ParseOffset(string s, int code)
        {
            Match o = Regex.Match(s ?? "", @"^([+-])(\d\d):(\d\d)$");
            if (!o.Success) throw new Fail(code);
            var t = new TimeSpan(int.Parse(o.Groups[2].Value), int.Parse(o.Groups[3].Value), 0);
            return o.Groups[1].Value == "-" ? -t : t;
        }

        static string FormatOffset(TimeSpan t) { return (t < TimeSpan.Zero ? "-" : "+") + t.ToString("hh\\:mm", Inv); }

        static string Date(DateTime? d) { return d == null ? null : d.Value.ToString(DateFormat, Inv); }

        // One element with its escaped text; nothing at all for no value (no self-closing elements).
        static string E(string name, object value)
        {
            string s = Convert.ToString(value, Inv);
            return string.IsNullOrEmpty(s) ? "" : "<" + name + ">" + SecurityElement.Escape(s) + "</" + name + ">";
        }
    }
}
