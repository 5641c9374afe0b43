// Stand-in for the SellerCloud REST API server (rest/api), for the calls that
// 013_SellerCloudRestAPI makes: token, orders, purchase orders, warehouses, physical inventory,
// QuickBooks status and exported flag. It keeps its data (read from a JSON file at start) in
// memory and changes it there. Start: SellerCloudStandIn.exe [port] [data file]
// (default 18013 and SellerCloudData.json beside the exe); listens on 127.0.0.1 only.
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;

namespace SellerCloudStandIn
{
    public class StandIn
    {
        public JObject Data;
        private readonly HttpListener listener = new HttpListener();
        private readonly HashSet<string> tokens = new HashSet<string>();

        public StandIn(string dataFile, int port = 18013)
        {
            Data = JObject.Parse(File.ReadAllText(dataFile));
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        }

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 18013;
            string file = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SellerCloudData.json");
            new StandIn(file, port).Start();
            Console.WriteLine("SellerCloud stand-in on http://127.0.0.1:" + port + "/rest/api (Ctrl+C stops)");
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            listener.BeginGetContext(Next, null);
        }

        private void Next(IAsyncResult ar)
        {
            HttpListenerContext ctx;
            try { ctx = listener.EndGetContext(ar); }
            catch (Exception) { return; }
            listener.BeginGetContext(Next, null);
            Answer(ctx);
        }

        public void Stop()
        {
            listener.Close();
        }

        private void Answer(HttpListenerContext ctx)
        {
            int status = 200;
            string reply = "";
            try
            {
                string path = ctx.Request.Url.AbsolutePath.ToLower().TrimEnd('/');
                string method = ctx.Request.HttpMethod;
                JObject body = null;
                string text = new StreamReader(ctx.Request.InputStream).ReadToEnd();
                if (text != "") body = JObject.Parse(text);
                lock (Data)
                {
                    if (path == "/rest/api/token" && method == "POST")
                    {
                        JObject user = (JObject)Data["User"];
                        if ((string)body["username"] != (string)user["username"] || (string)body["password"] != (string)user["password"])
                        {
                            status = 401; reply = "{\"Message\":\"Invalid user name or password\"}";
                        }
                        else
                        {
                            string token = Guid.NewGuid().ToString("N");
                            tokens.Add(token);
                            // Tokens issued here stay valid until the process stops, because
                            // nothing ever removes them from the set, whereas an OAuth-style
                            // bearer token that announces expires_in is refused by the real
                            // service once that many seconds have passed; so a client's
                            // token-renewal path never runs against this stub.
                            reply = JsonConvert.SerializeObject(new { access_token = token, token_type = "bearer", username = (string)user["username"], expires_in = 3600 });
                        }
                    }
                    else if (!tokens.Contains((ctx.Request.Headers["Authorization"] ?? "").Replace("Bearer ", "")))
                    {
                        status = 401; reply = "{\"Message\":\"Authorization has been denied for this request.\"}";
                    }
                    else if ((path == "/rest/api/orders" || path == "/rest/api/purchaseorders") && method == "GET")
                        reply = List(path == "/rest/api/orders" ? "Orders" : "PurchaseOrders", ctx.Request.QueryString);
                    else if (path == "/rest/api/warehouses" && method == "GET")
                        reply = new JObject(new JProperty("Items", Data["Warehouses"]), new JProperty("TotalResults", Data["Warehouses"].Count())).ToString(Formatting.None);
                    else if (path == "/rest/api/inventory/setphysicalinventory" && method == "PUT")
                    {
                        string wh = (string)body["WarehouseID"], sku = (string)body["ProductID"];
                        if (!Data["Warehouses"].Any(w => (string)w["ID"] == wh))
                        {
                            status = 400; reply = "{\"Message\":\"Warehouse " + wh + " not found\"}";
                        }
                        else
                        {
                            JToken row = Data["Inventory"].FirstOrDefault(i => (string)i["WarehouseID"] == wh && (string)i["ProductID"] == sku);
                            if (row == null) ((JArray)Data["Inventory"]).Add(row = new JObject(new JProperty("WarehouseID", int.Parse(wh)), new JProperty("ProductID", sku)));
                            row["PhysicalQty"] = body["PhysicalQty"];
                        }
                    }
                    else if (path == "/rest/api/orders/setquickbookstatus" && method == "PUT")
                        reply = Mark("Orders", body["OrderIDs"], "ExportedToQuickBooks", body["Exported"], "Orders successfully marked as exported to QuickBooks", ref status);
                    else if (path == "/rest/api/purchaseorders/setquickbookstatus" && method == "PUT")
                        reply = Mark("PurchaseOrders", body["PurchaseIDs"], "ExportedToQuickBooks", body["Exported"], "Purchase orders successfully marked as exported to QuickBooks", ref status);
                    else if (path == "/rest/api/orders/setexported" && (method == "PUT" || method == "POST"))
                        reply = Mark("Orders", body["Orders"], "Exported", body["Exported"], "Orders successfully marked as exported", ref status);
                    else
                    {
                        status = 404; reply = "{\"Message\":\"No HTTP resource was found that matches the request URI.\"}";
                    }
                }
            }
            catch (Exception ex)
            {
                status = 400; reply = JsonConvert.SerializeObject(new { Message = ex.Message });
            }
            byte[] bytes = Encoding.UTF8.GetBytes(reply);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        // One page of orders or purchase orders after the filters, as compact {"Items":[..],"TotalResults":n}.
        private string List(string name, System.Collections.Specialized.NameValueCollection q)
        {
            var items = Data[name].Where(o =>
                (q["createdOnFrom"] == null || (DateTime)o["CreatedOn"] >= DateTime.Parse(q["createdOnFrom"]))
                && (q["createdOnTo"] == null || (DateTime)o["CreatedOn"] <= DateTime.Parse(q["createdOnTo"]))
                && In(q["orderStatus"], o["Status"]) && In(q["shippingStatus"], o["ShippingStatus"])
                && In(q["paymentStatus"], o["PaymentStatus"]) && In(q["OrderIDs"], o["ID"])).ToList();
            int page = int.Parse(q["pageNumber"] ?? "1"), size = int.Parse(q["pageSize"] ?? "50");
            return new JObject(new JProperty("Items", new JArray(items.Skip((page - 1) * size).Take(size))),
                new JProperty("TotalResults", items.Count)).ToString(Formatting.None);
        }

        private static bool In(string list, JToken value)
        {
            return list == null || list.Split(',').Any(s => string.Equals(s.Trim(), (string)value, StringComparison.OrdinalIgnoreCase));
        }

        // Sets a flag on the listed orders; unknown IDs change nothing and give 400.
        private string Mark(string name, JToken ids, string flag, JToken on, string success, ref int status)
        {
            var found = ids.Select(id => Data[name].FirstOrDefault(o => (string)o["ID"] == (string)id)).ToList();
            if (found.Contains(null))
            {
                status = 400;
                return "{\"Message\":\"Unknown ID in " + ids.ToString(Formatting.None) + "\"}";
            }
            foreach (JToken o in found) o[flag] = (int)on == 1;
            return JsonConvert.SerializeObject(new { Success = success });
        }
    }
}
