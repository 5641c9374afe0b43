/*
 * Runs the SellerCloudRestAPI client Program against an in-process StandIn server and checks both
 * what each call returns and what it changed in the server's in-memory Data. Each test builds its
 * own server from SellerCloudData.json, its own temp folder and its own Program. The static
 * ProdPath and LoginTokenResp are reset first, because as static fields they would otherwise carry
 * over from the previous test. Dispose closes the listener and deletes the folder, so the next
 * test can bind the same port.
 */
using Newtonsoft.Json.Linq;
using SellerCloudStandIn;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;

namespace SellerCloudRestAPI.Tests
{
    // Each test starts the SellerCloud stand-in (its sample data file) on 127.0.0.1:18013 and
    // writes into its own folder.
    public class SellerCloudTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new class instance per test, so each test reads a fresh copy of the data
        /// file and changes made by one test do not reach another.
        /// </summary>
        private readonly StandIn server = new StandIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SellerCloudData.json"));
        /// <summary>
        /// A GUID makes the folder unique to the test. The trailing "/" matches the folder form
        /// given as ProdPathSet.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "sc013_" + Guid.NewGuid().ToString("N")) + "/";
        private readonly Program sc;

        public SellerCloudTests()
        {
            // The server is started before any client call. Tests in one class run one after
            // another under xUnit, so port 18013 is free again after the previous Dispose.
            server.Start();
            Directory.CreateDirectory(dir);
            Program.ProdPath = dir;
            Program.LoginTokenResp = null;
            sc = new Program { BaseURL = "http://127.0.0.1:18013/rest/api/orders", UserName = "demo@example.com", Password = "demo-pass", ProdPathSet = dir };
        }

        public void Dispose()
        {
            server.Stop();
            Directory.Delete(dir, true);
        }

        private string[] Ids(string json)
        {
            return JObject.Parse(json)["Items"].Select(o => (string)o["ID"]).ToArray();
        }

        /// <summary>
        /// Reads the server's live Data, so an assertion sees a change made through HTTP without
        /// another request.
        /// </summary>
        private JToken Order(string list, int id)
        {
            return server.Data[list].First(o => (int)o["ID"] == id);
        }

        [Fact]
        public void Process_DownloadsOrdersAndWritesPagesAndEntireFile()
        {
            string reason;
            string json = sc.Process(new string[0], out reason);

            Assert.Equal("", reason);
            Assert.Equal(new[] { "5001", "5002", "5003", "5004" }, Ids(json));
            // The merged result is expected to carry 1990-01-01 where an order had no ShipDate.
            // The page file checked below still holds the null the server sent.
            Assert.Equal("1990-01-01", (string)JObject.Parse(json)["Items"][0]["ShipDate"]);
            Assert.Equal(json, File.ReadAllText(Directory.GetFiles(dir, "_SellerCloud_Entire_2*.json").Single()));
            string[] pages = Directory.GetFiles(dir, "~SellerCloudRestAPI_2*.json").OrderBy(f => f).ToArray();
            Assert.Equal(2, pages.Length);
            Assert.Null(JObject.Parse(File.ReadAllText(pages[0]))["Items"][0]["ShipDate"].ToObject<DateTime?>());
            // The second page file is empty with TotalResults 4, so downloading is expected to
            // continue until a page comes back empty, and that empty page is saved too.
            Assert.Equal("{\"Items\":[],\"TotalResults\":4}", File.ReadAllText(pages[1]));
        }

        [Fact]
        public void Process_PurchaseOrders()
        {
            string reason;
            // "PO" switches to purchase orders, and the file names gain the PO prefix. The
            // Received filter is expected to leave only order 702.
            string json = sc.Process(new[] { "PurchaseStatusEn=Received" }, out reason, "", "PO");

            Assert.Equal("", reason);
            Assert.Equal(new[] { "702" }, Ids(json));
            Assert.Equal(json, File.ReadAllText(Directory.GetFiles(dir, "_SellerCloud_Entire_PO2*.json").Single()));
            Assert.Single(Directory.GetFiles(dir, "~SellerCloudRestAPI_PO2*_1.json"));
        }

        [Fact]
        public void SCGetWareHouses_ListsIntegerIdsAndReportsOthers()
        {
            ((JArray)server.Data["Warehouses"]).Add(JObject.Parse("{\"ID\":\"W-3\",\"Name\":\"Returns\"}"));
            Dictionary<string, string> warehouses;
            string reason;

            // The added warehouse has the ID "W-3", which is not an integer. The result is
            // expected to map name to ID only for Main and Overflow. The reason names the skipped
            // one and ends in a space.
            Assert.True(sc.SCGetWareHouses(out warehouses, out reason));
            Assert.Equal(new Dictionary<string, string> { { "Main", "1" }, { "Overflow", "2" } }, warehouses);
            Assert.Equal("ID not an integer=W-3 name=Returns ", reason);
        }

        [Fact]
        public void SCUpdateQty_SetsRoundedQuantityOrFailsForUnknownWarehouse()
        {
            string reason;
            // 12.5 is expected to be stored as 13 for SKU-BLUE-L in warehouse 2.
            Assert.True(sc.SCUpdateQty(out reason, 12.5m, "SKU-BLUE-L", "2"));
            Assert.Equal("", reason);
            Assert.Equal(13, (int)server.Data["Inventory"].Single(i => (string)i["ProductID"] == "SKU-BLUE-L" && (int)i["WarehouseID"] == 2)["PhysicalQty"]);

            Assert.False(sc.SCUpdateQty(out reason, 1m, "SKU-BLUE-L", "9"));
            Assert.Contains("(400) Bad Request", reason);
        }

        [Fact]
        public void SCUpdateQty_FailsWhenLoginFails()
        {
            string reason;
            // No password: login is not tried. A base URL without its scheme: login throws.
            sc.Password = "";
            // With an empty password, the call is expected to fail with "Credentials or URL
            // missing" and no request.
            Assert.False(sc.SCUpdateQty(out reason, 1m, "SKU-RED-M", "2"));
            Assert.Contains("Credentials or URL missing", reason);
            sc.Password = "demo-pass";
            sc.BaseURL = "127.0.0.1:18013/rest/api/orders";
            Assert.False(sc.SCUpdateQty(out reason, 1m, "SKU-RED-M", "2"));
            // SKU-RED-M in warehouse 2 keeps the 3 from the data file, so neither failed call
            // reached the server.
            Assert.Equal(3, (int)server.Data["Inventory"].Single(i => (string)i["ProductID"] == "SKU-RED-M" && (int)i["WarehouseID"] == 2)["PhysicalQty"]);
        }

        [Fact]
        public void SetQBExportedOnOff_MarksOrdersAndPurchaseOrders()
        {
            string reason, resp;
            Assert.True(sc.SetQBExportedOnOff(out reason, new[] { "5001", "5003" }, out resp));
            Assert.Equal("{\"Success\":\"Orders successfully marked as exported to QuickBooks\"}", resp);
            // The flags follow the order of Orders in the data: 5001 and 5003 are set, while 5002
            // and 5004 keep false.
            Assert.Equal(new[] { true, false, true, false }, server.Data["Orders"].Select(o => (bool)o["ExportedToQuickBooks"]));

            Order("PurchaseOrders", 702)["ExportedToQuickBooks"] = true;
            // A base URL ending in PurchaseOrders sends the call to the purchaseorders route. The
            // false argument then clears 702's flag, which was set just above.
            sc.BaseURL = "http://127.0.0.1:18013/rest/api/PurchaseOrders";
            Assert.True(sc.SetQBExportedOnOff(out reason, new[] { "702" }, out resp, false));
            Assert.False((bool)Order("PurchaseOrders", 702)["ExportedToQuickBooks"]);

            // An empty ID list is expected to be refused with this reason, and not sent.
            Assert.False(sc.SetQBExportedOnOff(out reason, new string[0], out resp));
            Assert.Equal("Orders AR is null or empty", reason);
        }

        [Fact]
        public void SetExportedOnOff_SetsAndClearsExportedFlag()
        {
            string reason, resp;
            Assert.True(sc.SetExportedOnOff(out reason, new[] { "5002", "5004" }, out resp));
            Assert.Equal("{\"Success\":\"Orders successfully marked as exported\"}", resp);
            Assert.Equal(new[] { false, true, false, true }, server.Data["Orders"].Select(o => (bool)o["Exported"]));

            Assert.True(sc.SetExportedOnOff(out reason, new[] { "5002" }, out resp, false, "PUT"));
            Assert.False((bool)Order("Orders", 5002)["Exported"]);
        }

        [Fact]
        public void WrongPassword_GivesReasonAndNoToken()
        {
            sc.Password = "wrong";
            string reason, resp;

            Assert.Equal("", sc.Process(new string[0], out reason));
            Assert.StartsWith("nothing downloaded - no order meet criteria SC Post Put Err=", reason);
            Assert.Contains("(401) Unauthorized", reason);
            Assert.Null(Program.LoginTokenResp);

            Assert.False(sc.SetExportedOnOff(out reason, new[] { "5001" }, out resp));
            Assert.Contains("(401) Unauthorized", reason);
            // The failed call leaves 5001's Exported flag false.
            Assert.False((bool)Order("Orders", 5001)["Exported"]);
        }

        [Fact]
        public void Process_ArgumentRules()
        {
            string reason;
            // A leading ";" on the first argument drops all of them; on a later one, only that one.
            Assert.Equal(4, Ids(sc.Process(new[] { ";OrderStatus=Completed", "OrderIDs=5001" }, out reason)).Length);
            // Only ";OrderStatus=InProcess" is dropped here, so the OrderIDs filter alone gives
            // 5001 and 5002.
            Assert.Equal(new[] { "5001", "5002" }, Ids(sc.Process(new[] { "OrderIDs=5001,5002", ";OrderStatus=InProcess" }, out reason)));
            // Dates, keys in any case.
            Assert.Equal(new[] { "5002", "5003" }, Ids(sc.Process(new[] { "fromorderdate=2026-11-04", "ToOrderDate=2026-11-30" }, out reason)));
            // Raw URL parameters replace the argument filters.
            Assert.Equal(new[] { "5002", "5003" }, Ids(sc.Process(new[] { "OrderIDs=5001" }, out reason, "?orderStatus=Completed")));
            // An ID range is refused before any request.
            Assert.Equal("", sc.Process(new[] { "OrderIDs=5001-5004" }, out reason));
            Assert.Equal("nothing downloaded - no order meet criteria Not Supported 5001-5004", reason);
        }

        [Fact]
        public void BaseUrlEndingInCapitalOrders_DownloadsAndListsWarehouses()
        {
            sc.BaseURL = "http://127.0.0.1:18013/rest/api/Orders";
            string reason;
            Assert.Equal(new[] { "5001", "5002", "5003", "5004" }, Ids(sc.Process(new string[0], out reason)));
            Dictionary<string, string> warehouses;
            Assert.True(sc.SCGetWareHouses(out warehouses, out reason));
            Assert.Equal(new Dictionary<string, string> { { "Main", "1" }, { "Overflow", "2" } }, warehouses);
        }

        [Fact]
        public void Process_MergesPages()
        {
            // With 4 orders and a page size of 3, page 1 holds 3 orders, page 2 holds 1 and page 3
            // is empty. That gives 3 page files, while the merged result holds all 4.
            sc.PageSize = "3";
            string reason;
            string json = sc.Process(new string[0], out reason);

            Assert.Equal(new[] { "5001", "5002", "5003", "5004" }, Ids(json));
            Assert.Equal(4, (int)JObject.Parse(json)["TotalResults"]);
            // The pattern counts only page files; the merged file starts with
            // "_SellerCloud_Entire" and is not counted.
            Assert.Equal(3, Directory.GetFiles(dir, "~SellerCloudRestAPI_*.json").Length);
        }
    }
}
