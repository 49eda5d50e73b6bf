using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using Xunit;

namespace VelsaLia.FormMaster.Tests
{
    // One browser's session with the example host (host/, served on 127.0.0.1:8080 by scripts/services.sh):
    // its cookies (the forms sign-in), a browser's User-Agent (the module reads it), redirects followed, and
    // pages posted back as a browser posts them, with every field of the form and its hidden state, in the
    // charset the page declares (windows-1252 when it declares none, as browsers take such a page).
    internal sealed class WebClientSession
    {
        public static readonly Uri Host = new Uri("http://127.0.0.1:8080/");

        private readonly CookieContainer _cookies = new CookieContainer();

        // The browser's User-Agent the session sends.
        public string UserAgent = "Mozilla/5.0 (X11; Linux x86_64; rv:115.0) Gecko/20100101 Firefox/115.0";

        // A session signed in through the host's sign-in page.
        public static WebClientSession SignIn(string username, string password)
        {
            WebClientSession session = new WebClientSession();
            HostPage login = session.Get("Login.aspx?ReturnUrl=%2fDefault.aspx");
            HostPage after = session.PostBack(login, "txtUsername", username, "txtPassword", password, "cmdLogin", "Sign in");
            Assert.True(after.Url.AbsolutePath.EndsWith("/Default.aspx"), "sign-in as " + username + " failed: " + after.Text());
            return session;
        }

        // The host page's address of a module control: Default.aspx?tabid=1&mid=N&ctl=KEY&name=value...
        public static string ModuleUrl(int moduleId, string controlKey, params string[] parameters)
        {
            return "Default.aspx?tabid=1&mid=" + moduleId + (string.IsNullOrEmpty(controlKey) ? "" : "&ctl=" + controlKey)
                + string.Concat(parameters.Select(p => "&" + p));
        }

        public HostPage Get(string url)
        {
            return Send(new Uri(Host, url), "GET", null, null);
        }

        // Posts the page's form back with the given changes as name, value pairs (a null value leaves the field
        // out). A clicked submit button is one such pair, as only the clicked one is sent; a link's postback is
        // "__EVENTTARGET", target, "__EVENTARGUMENT", argument.
        public HostPage PostBack(HostPage page, params string[] changes)
        {
            return PostBack(page, null, changes);
        }

        // As PostBack, with files for file inputs: field name to (file name, content).
        public HostPage PostBack(HostPage page, IDictionary<string, KeyValuePair<string, byte[]>> files, params string[] changes)
        {
            NameValueCollection fields = page.FormFields();
            for (int i = 0; i + 1 < changes.Length; i += 2)
            {
                fields.Remove(changes[i]);
                if (changes[i + 1] != null) fields[changes[i]] = changes[i + 1];
            }
            Dictionary<string, string> form = page.FormTag();
            Uri action = new Uri(page.Url, form.ContainsKey("action") ? WebUtility.HtmlDecode(form["action"]) : page.Url.ToString());
            Encoding encoding = page.Encoding;
            bool multipart = (files != null && files.Count > 0)
                || (form.ContainsKey("enctype") && form["enctype"].Equals("multipart/form-data", StringComparison.OrdinalIgnoreCase));
            if (!multipart)
            {
                string body = string.Join("&", fields.AllKeys.SelectMany(k => fields.GetValues(k)
                    .Select(v => HttpUtility.UrlEncode(k, encoding) + "=" + HttpUtility.UrlEncode(v, encoding))));
                return Send(action, "POST", "application/x-www-form-urlencoded", Encoding.ASCII.GetBytes(body));
            }
            string boundary = "----boundary" + Guid.NewGuid().ToString("N");
            MemoryStream stream = new MemoryStream();
            Action<string> write = s => { byte[] b = encoding.GetBytes(s); stream.Write(b, 0, b.Length); };
            foreach (string key in fields.AllKeys)
            {
                foreach (string value in fields.GetValues(key))
                {
                    write("--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + key + "\"\r\n\r\n" + value + "\r\n");
                }
            }
            foreach (KeyValuePair<string, KeyValuePair<string, byte[]>> file in files ?? new Dictionary<string, KeyValuePair<string, byte[]>>())
            {
                write("--" + boundary + "\r\nContent-Disposition: form-data; name=\"" + file.Key + "\"; filename=\"" + file.Value.Key
                    + "\"\r\nContent-Type: application/octet-stream\r\n\r\n");
                stream.Write(file.Value.Value, 0, file.Value.Value.Length);
                write("\r\n");
            }
            write("--" + boundary + "--\r\n");
            return Send(action, "POST", "multipart/form-data; boundary=" + boundary, stream.ToArray());
        }

        // Posts a body as a page's script or a SOAP client sends it, with a header ("Name: value") when given.
        public HostPage Post(string url, string contentType, string body, string header = null)
        {
            return Send(new Uri(Host, url), "POST", contentType, Encoding.UTF8.GetBytes(body), header);
        }

        // Sends a request and follows redirects (as GET), keeping the cookies each answer sets.
        private HostPage Send(Uri url, string method, string contentType, byte[] body, string header = null)
        {
            for (int redirects = 0; ; redirects++)
            {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = method;
                request.CookieContainer = _cookies;
                request.AllowAutoRedirect = false;
                request.UserAgent = UserAgent;
                request.Timeout = 120000;
                if (header != null) request.Headers.Add(header);
                if (body != null)
                {
                    request.ContentType = contentType;
                    using (Stream stream = request.GetRequestStream()) stream.Write(body, 0, body.Length);
                }
                HttpWebResponse response;
                try
                {
                    response = (HttpWebResponse)request.GetResponse();
                }
                catch (WebException e) when (e.Response != null)
                {
                    response = (HttpWebResponse)e.Response;
                }
                using (response)
                {
                    int status = (int)response.StatusCode;
                    string location = response.Headers["Location"];
                    if (status >= 300 && status < 400 && location != null && redirects < 10)
                    {
                        url = new Uri(url, location);
                        method = "GET";
                        body = null;
                        continue;
                    }
                    using (StreamReader reader = new StreamReader(response.GetResponseStream(), new HostPage(url, status, "", response.Headers).Encoding))
                    {
                        return new HostPage(url, status, reader.ReadToEnd(), response.Headers);
                    }
                }
            }
        }
    }

    // A page the host answered with, and what a browser reads off it.
    internal sealed class HostPage
    {
        public readonly Uri Url;
        public readonly int StatusCode;
        public readonly string Html;
        public readonly WebHeaderCollection Headers;

        public HostPage(Uri url, int statusCode, string html, WebHeaderCollection headers = null)
        {
            Url = url;
            StatusCode = statusCode;
            Html = html;
            Headers = headers ?? new WebHeaderCollection();
        }

        // The charset the page declares, else windows-1252, as a browser reads a page that declares none.
        public Encoding Encoding
        {
            get
            {
                string charset = Regex.Match(Headers["Content-Type"] ?? "", "charset=([^;\\s]+)").Groups[1].Value;
                return Encoding.GetEncoding(charset == "" ? "windows-1252" : charset);
            }
        }

        // Fails unless the page was served (200) with no error: no server error page, no module error message.
        public HostPage AssertServed()
        {
            Assert.True(StatusCode == 200, Url + " answered " + StatusCode + ": " + Text());
            Match message = Regex.Match(Html, "<div class=\"dnnFormMessage dnnFormValidationSummary\"[^>]*>(.*?)</div>", RegexOptions.Singleline);
            Assert.False(message.Success, Url + " shows an error: " + message.Groups[1].Value);
            return this;
        }

        // The name of the form field whose name is the given control ID or ends with "$" + it.
        public string NameOf(string controlId)
        {
            foreach (Match m in Tags(Html, "input|textarea|select|button"))
            {
                string name;
                if (Attributes(m.Groups["attrs"].Value).TryGetValue("name", out name) && (name == controlId || name.EndsWith("$" + controlId)))
                    return name;
            }
            throw new Xunit.Sdk.XunitException("no field " + controlId + " in " + Url + ": " + Text());
        }

        // The page's text without tags and scripts (for messages).
        public string Text()
        {
            string text = Regex.Replace(Html, "<(script|style)[^>]*>.*?</\\1>", " ", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", " "));
            text = Regex.Replace(text, "\\s+", " ").Trim();
            return text.Length > 2000 ? text.Substring(0, 2000) : text;
        }

        // The attributes of the page's <form>.
        public Dictionary<string, string> FormTag()
        {
            Match m = Tags(Html, "form").Cast<Match>().FirstOrDefault();
            if (m == null) throw new Xunit.Sdk.XunitException("no form in " + Url + ": " + Text());
            return Attributes(m.Groups["attrs"].Value);
        }

        // The form's fields as a browser sends them: inputs other than buttons and files, checked boxes,
        // text areas, each select's chosen options (else a single select's first); disabled fields left out.
        public NameValueCollection FormFields()
        {
            NameValueCollection form = new NameValueCollection();
            foreach (Match m in Tags(Html, "input|textarea|select"))
            {
                Dictionary<string, string> a = Attributes(m.Groups["attrs"].Value);
                string name;
                if (!a.TryGetValue("name", out name) || a.ContainsKey("disabled")) continue;
                string rest = Html.Substring(m.Index + m.Length);
                switch (m.Groups["name"].Value.ToLowerInvariant())
                {
                    case "input":
                        string type = a.ContainsKey("type") ? a["type"].ToLowerInvariant() : "text";
                        if (type == "submit" || type == "button" || type == "image" || type == "reset" || type == "file") continue;
                        if ((type == "checkbox" || type == "radio") && !a.ContainsKey("checked")) continue;
                        form.Add(name, a.ContainsKey("value") ? a["value"] : (type == "checkbox" || type == "radio" ? "on" : ""));
                        break;
                    case "textarea":
                        string text = rest.Substring(0, rest.IndexOf("</textarea>", StringComparison.OrdinalIgnoreCase));
                        form.Add(name, WebUtility.HtmlDecode(text.StartsWith("\r\n") ? text.Substring(2) : text.StartsWith("\n") ? text.Substring(1) : text));
                        break;
                    case "select":
                        string options = rest.Substring(0, rest.IndexOf("</select>", StringComparison.OrdinalIgnoreCase));
                        List<string> values = new List<string>();
                        string first = null;
                        foreach (Match o in Regex.Matches(options, "<option(?<attrs>[^>]*)>(?<text>[^<]*)", RegexOptions.IgnoreCase))
                        {
                            Dictionary<string, string> oa = Attributes(o.Groups["attrs"].Value);
                            string value = oa.ContainsKey("value") ? oa["value"] : WebUtility.HtmlDecode(o.Groups["text"].Value.Trim());
                            if (first == null) first = value;
                            if (oa.ContainsKey("selected")) values.Add(value);
                        }
                        if (values.Count == 0 && first != null && !a.ContainsKey("multiple")) values.Add(first);
                        foreach (string value in values) form.Add(name, value);
                        break;
                }
            }
            return form;
        }

        private static MatchCollection Tags(string html, string names)
        {
            return Regex.Matches(html, "<(?<name>" + names + ")\\b(?<attrs>(?:[^>\"']|\"[^\"]*\"|'[^']*')*)>", RegexOptions.IgnoreCase);
        }

        private static Dictionary<string, string> Attributes(string attrs)
        {
            Dictionary<string, string> result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (Match m in Regex.Matches(attrs, "(?<name>[\\w:$.-]+)(?:\\s*=\\s*(?:\"(?<value>[^\"]*)\"|'(?<value>[^']*)'|(?<value>[^\\s>]+)))?"))
            {
                result[m.Groups["name"].Value] = WebUtility.HtmlDecode(m.Groups["value"].Value);
            }
            return result;
        }
    }
}
