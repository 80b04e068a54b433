// Stand-in for the tax portals (e-payment, TIN, e-filing) the parts call; not the real portals.
// Each portal is served under its host name as the first path segment.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace Portal
{
    internal class Session
    {
        public long Id;
        public string Tan;
        public string Menu;
        public string Statement;
        public string Kyc;
        public DateTime Used = DateTime.Now;
    }

    internal static class Program
    {
        private const string Nsdl = "onlineservices.tin.nsdl.com";
        private const string Egov = "onlineservices.tin.egov-nsdl.com";
        private const string EFiling = "www1.incometaxindiaefiling.gov.in";
        private const string Tin = "/" + Nsdl + "/TIN/";
        private static readonly Dictionary<string, string> Menus = new Dictionary<string, string>
        {
            { "conso", "Request for Conso File" }, { "form16a", "Request for Form 16A" }
        };
        private static readonly string[] States =
        {
            "Andaman and Nicobar Islands", "Andhra Pradesh", "Arunachal Pradesh", "Assam", "Bihar", "Chandigarh",
            "Chhattisgarh", "Dadra and Nagar Haveli and Daman and Diu", "Delhi", "Goa", "Gujarat", "Haryana",
            "Himachal Pradesh", "Jammu and Kashmir", "Jharkhand", "Karnataka", "Kerala", "Ladakh", "Lakshadweep",
            "Madhya Pradesh", "Maharashtra", "Manipur", "Meghalaya", "Mizoram", "Nagaland", "Odisha", "Puducherry",
            "Punjab", "Rajasthan", "Sikkim", "Tamil Nadu", "Telangana", "Tripura", "Uttar Pradesh", "Uttarakhand",
            "West Bengal"
        };
        private static readonly string[] Natures =
        {
            "192 Salary", "193 Interest on securities", "194 Dividends", "94A Interest other than interest on securities",
            "94C Payment to contractors", "94H Commission or brokerage", "94I Rent",
            "94J Fees for professional or technical services", "195 Other sums payable to a non-resident"
        };
        private static readonly string[][] RegTypes =
        {
            new[] { "P", "Individual" }, new[] { "H", "HUF" }, new[] { "C", "Company" }, new[] { "F", "Firm" },
            new[] { "AB", "AOP/BOI" }, new[] { "T", "Trust" }, new[] { "G", "Government" },
            new[] { "L", "Local Authority" }, new[] { "J", "Artificial Juridical Person" }
        };
        private static readonly string[] FormNos = { "24Q", "26Q", "27Q", "27EQ" };
        private static readonly string[] Quarters = { "Q1", "Q2", "Q3", "Q4" };
        private static readonly int FyStart = DateTime.Now.Month >= 4 ? DateTime.Now.Year : DateTime.Now.Year - 1;
        private static readonly string[] Ays = Enumerable.Range(2019, FyStart - 2017).Select(YearText).ToArray();
        private static readonly string[][] Fys = Enumerable.Range(2010, FyStart - 2009).Select(y => new[] { YearText(y).Replace("-", ""), YearText(y) }).ToArray();
        private static readonly Regex PanRx = new Regex("^[A-Z]{5}[0-9]{4}[A-Z]$");
        private static readonly Dictionary<long, Session> Sessions = new Dictionary<long, Session>();
        private static readonly Dictionary<long, string> Requests = new Dictionary<long, string>();
        private static readonly Random Rnd = new Random();
        private static string accountsFile;
        private static long lastRef = 100000000 + DateTime.Now.Second * 1000;

        private static void Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: mono Portal.exe <port> <accounts file>");
                Environment.Exit(2);
            }
            accountsFile = args[1];
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
            listener.Start();
            Console.WriteLine("Portal stand-in listening on 127.0.0.1:" + args[0]);
            while (true)
            {
                var ctx = listener.GetContext();
                try
                {
                    Serve(ctx);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") + " " + ctx.Request.RawUrl + " failed: " + ex.Message);
                }
            }
        }

        private static void Serve(HttpListenerContext ctx)
        {
            int status = 200;
            string note = "", type = "text/html", body;
            try
            {
                body = Route(ctx.Request, ref type, ref note);
                if (body == null)
                {
                    status = 404;
                    body = Page("Not Found", "", "The requested page was not found.");
                }
            }
            catch (Exception ex)
            {
                status = 500;
                body = Page("Error", "", WebUtility.HtmlEncode(ex.Message));
            }
            var bytes = Encoding.UTF8.GetBytes(body);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = type + "; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") + " " + ctx.Request.HttpMethod + " " + ctx.Request.RawUrl + " " + status + note);
        }

        private static string Route(HttpListenerRequest req, ref string type, ref string note)
        {
            var f = Parse(req.Url.Query.TrimStart('?'));
            using (var r = new StreamReader(req.InputStream, Encoding.UTF8))
            {
                foreach (var kv in Parse(r.ReadToEnd()))
                {
                    f[kv.Key] = kv.Value;
                }
            }
            var path = Uri.UnescapeDataString(req.Url.AbsolutePath);
            int slash = path.IndexOf('/', 1);
            if (slash < 0)
            {
                return null;
            }
            string host = path.Substring(1, slash - 1), rest = path.Substring(slash), p = "/" + host;
            bool post = req.HttpMethod == "POST";
            if ((host == Nsdl || host == Egov) && rest == "/etaxnew/tdsnontds.jsp")
            {
                return Page("e-Payment : Pay Taxes Online",
                    "<script>function sendRequest(code) { location.href = '" + p + "/etaxnew/challan.jsp?code=' + code; }</script>",
                    "<p>Select the challan for the tax to be paid.</p><p><a href=\"javascript:sendRequest(281)\">CHALLAN NO./ITNS 281</a>"
                    + " (TDS/TCS by company or non-company deductees)</p>");
            }
            if ((host == Nsdl || host == Egov) && rest == "/etaxnew/challan.jsp" && Get(f, "code") == "281")
            {
                return post ? ChallanSubmit(f, host == Egov) : ChallanForm(p, host == Egov);
            }
            if (host == Nsdl && rest.StartsWith("/TIN/"))
            {
                return TinPage(rest.Substring(5), f, ref type, ref note);
            }
            if (host == EFiling && rest == "/e-FilingGS/Registration/RegistrationHome.html")
            {
                return Page("e-Filing : Registration", "", "<form name=\"registrationForm\" method=\"post\" action=\"" + p
                    + "/e-FilingGS/Registration/ValidatePan.html\">Registration Type: " + Select("userType", RegTypes, false)
                    + "PAN: " + Input("text", "panNo") + "<input type=\"submit\" value=\"Continue\"></form>");
            }
            if (host == EFiling && rest == "/e-FilingGS/Registration/ValidatePan.html" && post)
            {
                return ValidatePan(f);
            }
            return null;
        }

        private static string ChallanForm(string p, bool egov)
        {
            return Page("CHALLAN NO./ITNS 281", "", "<form name=\"challanForm\" method=\"post\" action=\"" + p + "/etaxnew/challan.jsp?code=281\">"
                + "Tax Applicable: " + Radio("MajorHead", "0020", "Company Deductees") + Radio("MajorHead", "0021", "Non-Company Deductees") + "<br>"
                + "Type of Payment: " + Radio("MinorHead", "200", "TDS/TCS Payable by Taxpayer") + Radio("MinorHead", "400", "TDS/TCS Regular Assessment") + "<br>"
                + "Nature of Payment: " + Select("NaturePayment", Natures.Select(n => new[] { n.Substring(0, 3), n }), true)
                + "TAN: " + Input("text", "TAN") + "Name: " + Input("text", "Name")
                + "Flat/Door/Block No.: " + Input("text", "Add_Line1") + "Premises/Building: " + Input("text", "Add_Line2")
                + "Road/Street: " + Input("text", "Add_Line3") + "Area/Locality: " + Input("text", "Add_Line4")
                + "Town/City/District: " + Input("text", "Add_Line5")
                + "State: " + Select("Add_State", States.Select(s => new[] { s, s }), true)
                + "PIN: " + Input(egov ? "number" : "text", "Add_PIN")
                + (egov ? "Email ID: " + Input("email", "Add_EMAIL") + "Mobile No.: " + Input("number", "Add_MOBILE") : "")
                + "Assessment Year: " + Select("AssessYear", Ays.Select(y => new[] { y, y }), true)
                + "<input type=\"submit\" value=\"Proceed\"></form>");
        }

        private static string ChallanSubmit(Dictionary<string, string> f, bool egov)
        {
            var e = new List<string>();
            var tan = Get(f, "TAN").ToUpperInvariant();
            var nature = Natures.FirstOrDefault(n => n.StartsWith(Get(f, "NaturePayment") + " "));
            Check(e, Get(f, "MajorHead") == "0020" || Get(f, "MajorHead") == "0021", "Select the tax applicable (Major Head).");
            Check(e, Get(f, "MinorHead") == "200" || Get(f, "MinorHead") == "400", "Select the type of payment (Minor Head).");
            Check(e, nature != null, "Select the nature of payment.");
            Check(e, Regex.IsMatch(tan, "^[A-Z]{4}[0-9]{5}[A-Z]$"), "TAN must be 4 letters, 5 digits and a letter.");
            Check(e, Get(f, "Name") != "", "Enter the name.");
            Check(e, Get(f, "Add_Line1") != "", "Enter address line 1 (Flat/Door/Block No.).");
            Check(e, States.Contains(Get(f, "Add_State")), "Select the state.");
            Check(e, Regex.IsMatch(Get(f, "Add_PIN"), "^[0-9]{6}$"), "PIN must be 6 digits.");
            Check(e, Ays.Contains(Get(f, "AssessYear")), "Select the assessment year.");
            if (egov)
            {
                Check(e, Regex.IsMatch(Get(f, "Add_EMAIL"), @"^[^@\s]+@[^@\s]+\.[^@\s]+$"), "Enter a valid email ID.");
                Check(e, Regex.IsMatch(Get(f, "Add_MOBILE"), "^[6-9][0-9]{9}$"), "Enter a valid 10-digit mobile number.");
            }
            var back = "<p><a href=\"challan.jsp?code=281\">Back to the challan</a></p>";
            if (e.Count > 0)
            {
                return Page("Challan not accepted", "", Errors(e) + back);
            }
            f["TAN"] = tan;
            f["NaturePayment"] = nature;
            f["MajorHead"] += f["MajorHead"] == "0020" ? " Company Deductees" : " Non-Company Deductees";
            f["MinorHead"] += f["MinorHead"] == "200" ? " TDS/TCS Payable by Taxpayer" : " TDS/TCS Regular Assessment";
            var names = "MajorHead MinorHead NaturePayment TAN Name Add_Line1 Add_Line2 Add_Line3 Add_Line4 Add_Line5 Add_State Add_PIN "
                + (egov ? "Add_EMAIL Add_MOBILE " : "") + "AssessYear";
            // The confirmation page ends with only a link back to the challan; on the real
            // e-payment portal this step goes on to the bank's net-banking site to make the
            // payment.
            return Page("Challan No./ITNS 281 - Confirm the data entered", "", "<table border=\"1\">"
                + string.Concat(names.Split(' ').Select(n => "<tr><td>" + n + "</td><td>" + WebUtility.HtmlEncode(Get(f, n)) + "</td></tr>"))
                + "</table>" + back);
        }

        private static string TinPage(string page, Dictionary<string, string> f, ref string type, ref string note)
        {
            var tan = Get(f, page == "checkTan.do" ? "TAN" : "tan").ToUpperInvariant();
            if (page == "checkTan.do")
            {
                type = "text/plain";
                return Accounts().Any(a => a[0] == tan) ? tan + "^registered^true" : tan + "^^false";
            }
            if (page == "JSP/security/TanLogin.jsp")
            {
                return Page("TIN : TAN Login", "", LoginForm());
            }
            if (page == "Login.do")
            {
                if (!Accounts().Any(a => a[0] == tan && a[1] == Get(f, "userid") && a[2] == Get(f, "password")))
                {
                    return Page("TIN : TAN Login", "", "<p>Invalid User ID Or Password</p>" + LoginForm());
                }
                if (Sessions.Values.Any(x => x.Tan == tan && Live(x)))
                {
                    return Page("TIN : TAN Login", "", "<p>You have Already Logged Into the System</p>");
                }
                var s = new Session { Tan = tan, Id = Rnd.Next(100000, 1000000) };
                while (Sessions.ContainsKey(s.Id))
                {
                    s.Id++;
                }
                Sessions[s.Id] = s;
                note = " session " + s.Id + " for " + tan;
                return Page("TIN : Welcome " + tan, Script(s.Id, string.Concat(Menus.Select(m => "addMenu('" + m.Value + "','/CommonKYC.do?ID=" + s.Id + "&menu=" + m.Key + "');\n"))),
                    "<ul>" + string.Concat(Menus.Select(m => "<li><a href=\"" + Tin + "CommonKYC.do?ID=" + s.Id + "&amp;menu=" + m.Key + "\">" + m.Value + "</a></li>"))
                    + "<li><a href=\"" + Tin + "Log-Off.do?ID=" + s.Id + "\">Log Off</a></li></ul>");
            }
            if (!new[] { "Log-Off.do", "CommonKYC.do", "ValidateStatement.do", "SubmitKYC.do", "SubmitRequest.do" }.Contains(page))
            {
                return null;
            }
            long id;
            Session ss;
            if (!long.TryParse(Get(f, "ID"), out id) || !Sessions.TryGetValue(id, out ss) || !Live(ss))
            {
                return Page("TIN", "", "<p>Your Session Has Expired.Please Login Again.</p><a href=\"" + Tin + "JSP/security/TanLogin.jsp\">Login</a>");
            }
            ss.Used = DateTime.Now;
            if (page == "Log-Off.do")
            {
                Sessions.Remove(id);
                return Page("TIN : Log Off", "", "You have been logged off successfully. <a href=\"" + Tin + "JSP/security/TanLogin.jsp\">Login again</a>");
            }
            if (page == "CommonKYC.do")
            {
                ss.Menu = Menus.ContainsKey(Get(f, "menu")) ? Get(f, "menu") : null;
                ss.Statement = ss.Kyc = null;
            }
            if (ss.Menu == null)
            {
                return Page("TIN", Script(id, ""), "<p>Choose a request from the menu first.<br></p>");
            }
            var e = new List<string>();
            Func<string, string> page2 = body => Page(Menus[ss.Menu], Script(id, ""), body);
            if (page == "CommonKYC.do" || page == "SubmitKYC.do" && ss.Statement == null)
            {
                Check(e, page == "CommonKYC.do", "Validate the statement first.");
                return page2(StatementForm(id, e));
            }
            if (page == "ValidateStatement.do")
            {
                Check(e, Regex.IsMatch(Get(f, "stmtRRRNo"), "^[0-9]{15}$"), "Token number must be 15 digits.");
                Check(e, FormNos.Contains(Get(f, "stmtFormNo")), "Select the form number.");
                Check(e, Quarters.Contains(Get(f, "stmtPeriod")), "Select the quarter.");
                Check(e, Fys.Any(y => y[0] == Get(f, "stmtFinyr")), "Select the financial year.");
                if (e.Count > 0)
                {
                    return page2(StatementForm(id, e));
                }
                ss.Statement = "token " + f["stmtRRRNo"] + ", form " + f["stmtFormNo"] + ", " + f["stmtPeriod"] + ", FY " + f["stmtFinyr"];
                return page2(KycForm(id, e));
            }
            if (page == "SubmitKYC.do")
            {
                decimal amount;
                Check(e, Regex.IsMatch(Get(f, "bsrCode"), "^[0-9]{7}$"), "BSR code must be 7 digits.");
                Check(e, decimal.TryParse(Get(f, "chalnAmt"), out amount), "Challan amount must be numeric.");
                for (int i = 1; i <= 3; i++)
                {
                    if (i == 1 || Get(f, "kycPan" + i) != "" || Get(f, "kycAmt" + i) != "")
                    {
                        Check(e, PanRx.IsMatch(Get(f, "kycPan" + i).ToUpperInvariant()), "PAN " + i + " is not a valid PAN.");
                        Check(e, decimal.TryParse(Get(f, "kycAmt" + i), out amount), "Amount " + i + " must be numeric.");
                    }
                }
                if (e.Count > 0)
                {
                    return page2(KycForm(id, e));
                }
                ss.Kyc = "BSR " + f["bsrCode"] + ", challan " + Get(f, "chalnSlNo") + " of " + Get(f, "chalnDate") + " for " + f["chalnAmt"]
                    + ", PAN " + f["kycPan1"].ToUpperInvariant() + " " + f["kycAmt1"];
                if (ss.Menu == "conso")
                {
                    return page2("<p>Your request for Conso file has been generated successfully vide reference no. " + NewRequest(ss, ref note)
                        + ".<br>Please quote this number in any further correspondence.</p>");
                }
                return page2("<p>The statement and challan details have been verified.<br>Submit the request to generate it.</p>"
                    + "<form name=\"commonKYCRequestForm\" method=\"post\" action=\"" + Tin + "SubmitRequest.do?ID=" + id + "\">"
                    + "<input type=\"submit\" value=\"Submit Request\"></form>");
            }
            if (ss.Kyc == null)
            {
                return page2("<p>There is no verified request to submit.<br></p>");
            }
            return page2("<p>Your request has been generated successfully vide reference no. " + NewRequest(ss, ref note) + ".</p>");
        }

        private static bool Live(Session s)
        {
            return (DateTime.Now - s.Used).TotalMinutes < 20;
        }

        private static long NewRequest(Session s, ref string note)
        {
            var n = ++lastRef;
            Requests[n] = s.Tan + " " + Menus[s.Menu] + ": " + s.Statement + "; " + s.Kyc;
            s.Statement = s.Kyc = null;
            note = " reference " + n + " = " + Requests[n];
            return n;
        }

        private static List<string[]> Accounts()
        {
            return File.ReadAllLines(accountsFile).Where(l => !l.StartsWith("#")).Select(l => l.Split(',').Select(x => x.Trim()).ToArray())
                .Where(a => a.Length == 3).Select(a => new[] { a[0].ToUpperInvariant(), a[1], a[2] }).ToList();
        }

        // The login page holds a search form ahead of the login form, so a caller finds the login
        // form by its name and the later pages' forms anew.
        private static string LoginForm()
        {
            return "<form name=\"searchForm\">Search: " + Input("text", "searchText") + "<input type=\"submit\" value=\"Go\"></form>"
                + "<form name=\"logonForm\" method=\"post\" action=\"" + Tin + "Login.do\">User ID: " + Input("text", "userid")
                + "TAN: " + Input("text", "tan") + "Password: " + Input("password", "password") + "<input type=\"submit\" value=\"Login\"></form>";
        }

        private static string Script(long id, string menus)
        {
            return "<script>\nfunction addMenu(a, b) { }\n" + menus + "addMenu('/Log-Off.do?ID=" + id + "','Log Off');\n</script>";
        }

        private static string StatementForm(long id, List<string> e)
        {
            return Errors(e) + "<form name=\"commonKYCValidateStatement\" method=\"post\" action=\"" + Tin + "ValidateStatement.do?ID=" + id + "\">"
                + "Token Number: " + Input("text", "stmtRRRNo") + "Form No.: " + Select("stmtFormNo", FormNos.Select(x => new[] { x, x }), true)
                + "Quarter: " + Select("stmtPeriod", Quarters.Select(x => new[] { x, x }), true)
                + "Financial Year: " + Select("stmtFinyr", Fys, true) + "<input type=\"submit\" value=\"Validate\"></form>";
        }

        private static string KycForm(long id, List<string> e)
        {
            return Errors(e) + "<form name=\"commonKYCForm\" method=\"post\" action=\"" + Tin + "SubmitKYC.do?ID=" + id + "\">"
                + "BSR Code: " + Input("text", "bsrCode") + "Challan Serial No.: " + Input("text", "chalnSlNo")
                + "Date of Deposit: " + Input("text", "chalnDate") + "Challan Amount: " + Input("text", "chalnAmt")
                + string.Concat(Enumerable.Range(1, 3).Select(i => "PAN " + i + ": " + Input("text", "kycPan" + i) + "Amount " + i + ": " + Input("text", "kycAmt" + i)))
                + "<input type=\"submit\" value=\"Submit\"></form>";
        }

        /// <summary>
        /// Only the PAN's pattern and its fourth letter are checked against the chosen registration
        /// type here, so any well-formed PAN of the right type is reported valid; the real e-Filing
        /// registration also looks the PAN up in the department's records and rejects one that does
        /// not exist.
        /// </summary>
        private static string ValidatePan(Dictionary<string, string> f)
        {
            var pan = Get(f, "panNo").ToUpperInvariant();
            var chosen = RegTypes.FirstOrDefault(t => t[0] == Get(f, "userType"));
            var holder = PanRx.IsMatch(pan) ? RegTypes.FirstOrDefault(t => t[0].Contains(pan[3])) : null;
            string reason = chosen == null ? "select a registration type."
                : !PanRx.IsMatch(pan) ? "a PAN is five letters, four digits and a letter."
                : holder == null ? "the fourth letter " + pan[3] + " is no PAN holder type."
                : holder != chosen ? "the PAN is of holder type " + holder[1] + ", not " + chosen[1] + "." : null;
            return Page("e-Filing : Registration", "", "<p>PAN Status: " + (reason == null ? "Valid - " + pan + " is a PAN of holder type " + chosen[1] + "."
                : "Invalid - " + WebUtility.HtmlEncode(reason)) + "</p>");
        }

        private static string Page(string title, string head, string body)
        {
            return "<html><head><title>" + title + "</title>" + head + "</head><body><h3>" + title + "</h3>" + body + "</body></html>";
        }

        private static string Input(string type, string name)
        {
            return "<input type=\"" + type + "\" name=\"" + name + "\"><br>";
        }

        private static string Radio(string name, string value, string label)
        {
            return "<input type=\"radio\" name=\"" + name + "\" value=\"" + value + "\">(" + value + ") " + label + " ";
        }

        private static string Select(string name, IEnumerable<string[]> options, bool prompt)
        {
            return "<select name=\"" + name + "\">" + (prompt ? "<option value=\"\">--Select--</option>" : "")
                + string.Concat(options.Select(o => "<option value=\"" + o[0] + "\">" + o[1] + "</option>")) + "</select><br>";
        }

        private static string Errors(List<string> e)
        {
            return e.Count == 0 ? "" : "<p>" + WebUtility.HtmlEncode(string.Join("\n", e)).Replace("\n", "<br>") + "</p>";
        }

        private static void Check(List<string> e, bool ok, string message)
        {
            if (!ok)
            {
                e.Add(message);
            }
        }

        private static string YearText(int year)
        {
            return year + "-" + ((year + 1) % 100).ToString("00");
        }

        private static string Get(Dictionary<string, string> f, string key)
        {
            string v;
            return f.TryGetValue(key, out v) ? v.Trim() : "";
        }

        private static Dictionary<string, string> Parse(string s)
        {
            var d = new Dictionary<string, string>();
            foreach (var kv in s.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Split(new[] { '=' }, 2)))
            {
                d[Uri.UnescapeDataString(kv[0].Replace('+', ' '))] = kv.Length > 1 ? Uri.UnescapeDataString(kv[1].Replace('+', ' ')) : "";
            }
            return d;
        }
    }
}
