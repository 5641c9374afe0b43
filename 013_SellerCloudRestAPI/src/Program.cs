/*
 * Wraps the SellerCloud REST API: it logs in for a bearer token, pages through order or
 * purchase-order lists, reads warehouses, sets physical inventory, and flags orders as exported or
 * QuickBooks-exported. GetLoginToken posts the credentials through SCPostPut and stores the token
 * in the static LoginTokenResp. The other calls send that token to SCGET or SCPostPut. Process
 * turns key=value arguments into filters for FetchOrders, which merges every page into one JSON
 * string and writes dump files to ProdPath. Each method rewrites BaseURL by removing or collapsing
 * /orders and /PurchaseOrders segments, so one base URL serves root-level and order endpoints.
 * Errors come back as out reason strings and are appended by FnDebug to a daily log file.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text.RegularExpressions;

namespace SellerCloudRestAPI
{
    /// <summary>
    /// Each instance carries its own credentials, base URL and page size. The login token, its
    /// timing fields, the output path and the testing switch are static, so every instance in the
    /// process shares them.
    /// </summary>
    public class Program
    {
        /// <summary>
        /// SCPostPut resets request, rdr and response at the start of every call, and SCGET resets
        /// rdr and response, so these fields only ever hold the objects of the most recent call.
        /// </summary>
        private HttpWebRequest request;
        private StreamReader rdr;
        private HttpWebResponse response;

        private const string DQ = @""""; //my constant string for double-quote
        private const string DDQ = @""""""; // my constant string for 2 double-quotes

        public string UserName = "";
        public string Password = "";
        public string BaseURL = "";
        /// <summary>
        /// Kept as text because it is pasted straight into the orders query string as pageSize;
        /// FetchOrders asks for this many orders per page.
        /// </summary>
        public string PageSize = "10000";
        /// <summary>
        /// Process copies this into the static ProdPath when it starts, so the log and dump
        /// location follows the last instance that ran Process.
        /// </summary>
        public string ProdPathSet = "";
        /// <summary>
        /// The application base directory, which FnDebug uses as the log folder whenever ProdPath
        /// is empty.
        /// </summary>
        public static string AppPath = AppDomain.CurrentDomain.SetupInformation.ApplicationBase;
        /// <summary>
        /// FnDebug is static and appends to a shared file, so this lock makes writes from different
        /// threads in the process go in one at a time.
        /// </summary>
        private static object myLock = new object();

        /// <summary>
        /// Every caller of GetLoginToken stores its result here, replacing the previous token.
        /// SCGetWareHouses reuses whatever token is already here and logs in only when this is
        /// null.
        /// </summary>
        public static TokenResponse LoginTokenResp = null;
        public static DateTime TokenDT;
        /// <summary>
        /// Set by GetLoginToken to the login time plus TokenExpireMins minus one minute. With the
        /// default 60, a login at 10:00 gives 10:59.
        /// </summary>
        public static DateTime TokenNextExpireDT;
        public static double TokenExpireMins = 60D;

        public const string Nil = "";
        /// <summary>
        /// When true, each catch block calls Debugger.Break, stopping in an attached debugger
        /// before the error is logged.
        /// </summary>
        public static bool myTesting = false;
        /// <summary>
        /// Folder for the log and the JSON dump files. FetchOrders prepends it with no separator of
        /// its own, so it needs a trailing separator there. When empty, the dumps go to the working
        /// directory.
        /// </summary>
        public static string ProdPath = "";

        /// <summary>
        /// DropShip Status
        /// </summary>
        public enum DropShipStatusType
        {
            None = 0,
            Pending = 1,
            Requested = 2,
            Acknowledged = 3,
            Processed = 4,
            PartialProcessed = 5,
            Cancelled = 6,
            Invalid = 7
        }
        /// <summary>
        /// Order Relationship type
        /// </summary>
        public enum OrderRelationShipType
        {
            Unknown = 0,
            /// <summary>
            ///main order
            /// </summary>
            Parent = 1,
            /// <summary>
            ///result of one of the following options of split
            ///-Move Complete Subitems To A Separate Session
            ///--Move Selected Subitems To A Separate Session
            ///-Split The Session Into Equal Partitions
            /// </summary>
            Child = 2,
            Related = 3,
            /// <summary>
            /// order is source of split. When there are 2 records - one with Child + one with this. They are usually mirror images of each other
            /// </summary>
            SplitFrom = 4,
            /// <summary>
            /// order that was result of the split. When there are 2 records - one with Parent Enum + one with this. They are usually mirror images of each other
            /// </summary>
            SplitTo = 5,
        }
        /// <summary>
        /// FullyShipped is the default shipping status that Process lists when no ShippingStatus
        /// argument is given.
        /// </summary>
        public enum OrderShippingStatus
        {
            Unknown = 0,
            Unshipped = 1,
            PartiallyShipped = 2,
            FullyShipped = 3,
            ReadyForPickup = 4
        }
        /// <summary>
        ///Orders Source
        /// </summary>
        public enum OrderSourceEn
        {
            Local_Store = 0,
            eBayOrder = 1,
            eBaySingleItem = 2,
            Yahoo = 3,
            Amazon = 4,
            PriceGrabber = 5,
            Website = 6,
            Buy = 7,
            NewEggMall = 12,
            Magento = 15,
            QuickBooks = 16,
            RMS = 17,
            Cart32 = 18,
            Sears = 19,
            FBA = 20,
            Wholesale = 21,
            Overstock = 22,
            NewEggdotcom = 23,
            Etsy = 24,
            Bonanza = 25,
            PriceFalls = 26,
            Wayfair = 27,
            UnbeatableSale = 28,
            VendorCentral = 29,
            Hayneedle = 30,
            SmartBargains = 31,
            uBid = 32,
            ATGStores = 33,
            StacksAndStacks = 34,
            Sharkstores = 35,
            BestBuy = 36,
            Kohls = 37,
            Staples = 38,
            OneStopPlus = 39,
            Meijer = 40,
            Sonsi = 41,
            Walmart = 42,
            HSN = 43,
            NewEgg_Business = 44,
            KMart = 45,
            Wish = 46,
            SPRichards = 47,
            FingerHut = 48,
            Groupon = 49,
            Walmart_Marketplace = 50,
            ShopHQ = 51,
            PriceMinister = 52,
            GS = 53,
            DrugStore = 54,
            MercadoLibre = 55,
            JET = 56,
            ElevenMain = 57,
            SearsVendor = 58,
            Choxi = 59,
            TradeMe = 60,
            Tanga = 61,
            Target = 62,
            GrouponMarketplace = 63,
            Reverb = 64,
            BedBathAndBeyond = 65,
            Dropship_Central = 66,
            DSW = 67,
            Houzz = 68,
            Gilt = 69,
            BestBuyDS = 70,
            TopHatter = 71,
            HomeDepot = 72,
            MassGenie = 73,
            Cdiscount = 74,
            GrouponGateway = 75,
            SBN = 76,
            GoogleExpress = 77,
            Target_Plus = 78,
        }
        /// <summary>
        /// Order Status enum
        /// </summary>
        public enum OrderStatusCode
        {
            Canceled = -1,
            ShoppingCart = 1,
            InProcess = 2,
            Completed = 3,
            ProblemOrder = 100,
            OnHold = 200,
            Quote = 300,
            Void = 999,
        }
        /// <summary>
        /// Order Status enum
        /// </summary>
        public enum OrderStatusEn
        {
            Cancelled = -1,
            ShoppingCart = 1,
            InProcess = 2,
            Completed = 3,
            ProblemOrder = 100,
            OnHold = 200,
            Quote = 300,
            Void = 999,
        }
        /// <summary>
        /// This is default tag used only when no other tags were applied against the specific session.Can be extended.
        /// </summary>
        public enum OrderSubTypeType
        {
            None = 0,
            Sample = 1,
            Charity = 2,
            eBayNow = 3,
            eBayLocalPickup = 4,
            Same_Day_Delivery = 5,
            GS = 6,
            Prime = 7,
            FBA_Exchange = 8,
            Amazon_Business = 9,
            Amazon_Business_Prime = 10,
            Second_Day = 11,
            Wish_Express = 12,
            SBN = 13,
        }
        /// <summary>
        /// PO Payment Status Enum
        /// </summary>
        public enum POPaymentStatusEn
        {
            NoPayment = 1,
            Authorized = 2,
            Charged = 3,
            Uncleared = 4,
            PartiallyRefunded = 5,
            FullRefund = 6,
            PartialPayment = 7,
            eBayPaid = 8,
            PaymentError = 9,
        }
        /// <summary>
        /// Payment Status Enum
        /// </summary>
        public enum PaymentStatusEn
        {
            All = 10,
            NoPayment = 20,
            Charged = 30,
            /// <summary>
            /// Refund that does not cover the total amount of transaction
            /// </summary>
            PartialRefund = 40,
            /// <summary>
            /// Payment with no refunds that does not cover the total amount of the transaction
            /// </summary>
            PartiallyPaid = 50,
        }
        /// <summary>
        /// The PO statuses so far listed are:
        /// 0 - Saved
        /// 1 - Ordered
        /// 2 - Pending
        /// 3 - Received
        /// 4 - Cancelled
        /// 5 - Completed
        /// </summary>
        public enum PurchaseStatusEn
        {
            /// <summary>
            /// Select = -1 lies outside the 0 to 5 range of the statuses listed in the summary
            /// above.
            /// </summary>
            Saved = 0,
            Ordered = 1,
            Pending = 2,
            Received = 3,
            Cancelled = 4,
            Completed = 5,
            Select = -1,
        }
        /// <summary>
        /// Received Status for items and orders
        /// </summary>
        public enum ReceivedStatusesEn
        {
            None = 1,
            PartiallyReceived = 2,
            FullReceived = 3
        }
        /// <summary>
        /// Shipping Status for items and orders
        /// </summary>
        public enum shippingStatusesEn
        {
            /// <summary>
            /// Same member names and values as ReceivedStatusesEn.
            /// </summary>
            None = 1,
            PartiallyReceived = 2,
            FullReceived = 3
        }


        public bool SCGetWareHouses(out Dictionary<string, string> pWareHouseIDDict, out string pOutReason, string pID = "")
        {
            // Returns true once the list was fetched and parsed, even if some entries were
            // skipped. The dictionary maps each warehouse name to its ID text.
            bool vOK = false;
            pOutReason = "";
            string getWareHouseURLCon = "/Warehouses";

            pWareHouseIDDict = null;

            // Example: a BaseURL of …/api/orders/ becomes …/api/orders/Warehouses here, and then
            // …/api/Warehouses after the replace below.
            string vCloudURL = (this.BaseURL.TrimEnd('/')) + getWareHouseURLCon;
            // The warehouse list lives at the API root, so an /orders segment in BaseURL is
            // removed, in any letter case.
            vCloudURL = Regex.Replace(vCloudURL, @"/orders", "", RegexOptions.IgnoreCase);

            // The cached token is used as it is, with no expiry check in this method; a login
            // happens only when no token is held yet.
            if (LoginTokenResp == null)
            {
                string vLoginResp;
                LoginTokenResp = GetLoginToken(out vLoginResp, out pOutReason);
                if (LoginTokenResp == null)
                {
                    pOutReason = $"Unable to get SellerCloud Token {pOutReason}";
                    goto EndProc;
                }
            }

            // This call sits outside the try, so any exception SCGET lets through reaches the
            // caller. An empty response leaves the dictionary null, the result false and SCGET's
            // reason in pOutReason.
            string vResp = SCGET(vCloudURL, LoginTokenResp.access_token, out pOutReason);

            string warehouse = "";
            string warehouseId = "";

            try
            {
                if (vResp != "")
                {
                    pWareHouseIDDict = new Dictionary<string, string>();

                    // Each element of the top-level Items array is read for Name and ID. An ID
                    // that is not an integer is added to pOutReason and left out of the
                    // dictionary.
                    foreach (JObject c in JObject.Parse(vResp)["Items"])
                    {
                        warehouse = (string)c["Name"];
                        warehouseId = (string)c["ID"];
                        warehouseId = warehouseId.Trim();
                        Int32 iWH;
                        if (!Int32.TryParse(warehouseId, out iWH))
                        {
                            pOutReason = $"{pOutReason}ID not an integer={warehouseId} name={warehouse} ";
                        }
                        else
                        {
                            // A repeated warehouse name makes Add throw, as does a missing ID at
                            // Trim above. The catch then reports the error and the result stays
                            // false, while the dictionary keeps the entries added so far.
                            pWareHouseIDDict.Add(warehouse, warehouseId);
                        }

                    }
                    vOK = true;

                    vOK = true;
                }
            }
            catch (Exception ex)
            {
                pOutReason = "SC Get Warehouses Err=" + ex.Message;
            }

            // Reached both after a failed login and at the normal end, so every outcome is logged
            // with the result and reason.
            EndProc:
            FnDebug("SC Get WareHouses Exit " + vOK + " " + pOutReason);
            return vOK;
        }


        private const string scUpdateQtyURLCon = @"/rest/api/Inventory/SetPhysicalInventory";
        private const string scUpdateQtyShortURLCon = @"/Inventory/SetPhysicalInventory";

        private const string KWWarehouseCode = @"%wh%";
        private const string KWSKU = @"%sku%";
        private const string KWQtyOH = @"%qty%";
        /// <summary>
        /// Example: warehouse "3", SKU "ABC" and quantity 12.4 give {"WarehouseID": "3",
        /// "ProductID":"ABC", "PhysicalQty": 12}. The IDs go in as quoted strings and the quantity
        /// as a bare number.
        /// </summary>
        private const string scUpdateQtyJSON = @"{""WarehouseID"": ""%wh%"", ""ProductID"":""%sku%"", ""PhysicalQty"": %qty%}";

        //NOTE PUT is used here
        public bool SCUpdateQty(out string pOutReason, decimal pQty, string pSKU, string pWarehouseID)
        {
            // Sets one product's physical quantity in one warehouse with a PUT through
            // GenericSend, which logs in afresh first.
            bool vOK = false;

            // The "0" format drops the decimals, so the quantity is sent as a whole number.
            string json1 = scUpdateQtyJSON.Replace(KWWarehouseCode, pWarehouseID).Replace(KWQtyOH, pQty.ToString("0")).Replace(KWSKU, pSKU);

            string vCloudURL = this.BaseURL;
            // /orders is removed in any letter case before the short inventory path is added. For
            // example, …/api/orders becomes …/api/Inventory/SetPhysicalInventory.
            vCloudURL = Regex.Replace(vCloudURL, @"/orders", "", RegexOptions.IgnoreCase) + scUpdateQtyShortURLCon;

            string sResp = GenericSend(vCloudURL, json1, out pOutReason, "PUT"
                     , 120000);
            // True when the response has any text, or when the reason holds no "Err=". Failures in
            // SCPostPut and GetLoginToken both write reasons containing "Err=" and leave the
            // response empty, so they yield false.
            if (sResp != "" || pOutReason.Contains("Err=") == false)
            {
                vOK = true;
            }
            return vOK;
        }

        public string GenericSend(string pURL, string pJSON, out string pOutReason
            , string pHttpMethod = "POST"
            , int pTimeOut = 120000)
        {
            // Gets a fresh token on every call, then posts the body with it. When the login fails,
            // the result is empty and pOutReason carries the login's reason.
            string sResp = "";

            string vLoginResp;
            LoginTokenResp = GetLoginToken(out vLoginResp, out pOutReason);
            if (LoginTokenResp != null)
            {
                sResp = SCPostPut(pURL, pJSON, LoginTokenResp.access_token, out pOutReason, pHttpMethod, 120000);
            }
            return sResp;

        }


        //To update the Marketplace download status 
        public bool SetExportedOnOff(out string pOutReason
                         , string[] pOrdersIDAR
                        , out string pOutResponse
                         , bool pExported = true
                         , string pHttpMethod = "POST", int pTimeOut = 120000)
        {
            // Marks the given orders as exported (1) or not exported (0) and returns true only
            // when the reply confirms it.
            int iExported = 0;
            bool vOK = false;
            pOutResponse = "";
            string vLoginResp;
            string vJSON = "";

            // An empty or null ID array ends here, without a login or a request.
            if (pOrdersIDAR == null || pOrdersIDAR.Length == 0)
            {
                pOutReason = "Orders AR is null or empty";
            }
            else
            {
                LoginTokenResp = GetLoginToken(out vLoginResp, out pOutReason);
                if (LoginTokenResp != null)
                {
                    if (pExported == true) iExported = 1;
                    // The IDs are joined as they are, so they must be numeric text. For example,
                    // {"101","102"} with pExported true gives {"Orders":[101,102],"Exported": 1}.
                    vJSON = @"{" + "\"Orders\":["
                               + string.Join(",", pOrdersIDAR) + "]," + "\"Exported\": " + iExported.ToString() + "}";

                    // Example: a BaseURL ending in /orders gives …/ordersOrders/SetExported, which
                    // the replaces turn into …/Orders/SetExported. They cover the four letter-case
                    // mixes of the doubled segment.
                    string postUrl = BaseURL + "Orders/SetExported";
                    postUrl = postUrl.Replace("/OrdersOrders", "/Orders").Replace("/ordersorders", "/Orders").Replace("/Ordersorders", "/Orders").Replace("/ordersOrders", "/Orders");
                    // The result depends only on the reply containing "Orders successfully marked"
                    // in exactly that case. An empty reply from a failed call gives false.
                    pOutResponse = SCPostPut(postUrl, vJSON, LoginTokenResp.access_token, out pOutReason, pHttpMethod, 120000);

                    //{"Success":"Orders successfully marked as downloaded"}
                    vOK = pOutResponse.Contains("Orders successfully marked");
                }
            }

            FnDebug("Set Exported On Off IDs=" + vJSON + " On/Off=" + pExported.ToString());
            return vOK;
        }

        public bool SetQBExportedOnOff(out string pOutReason
                        , string[] pOrdersIDAR
                       , out string pOutResponse
                        , bool pExported = true
                        , string pHttpMethod = "POST", int pTimeOut = 120000)
        {
            // Sets the QuickBooks-exported flag for orders, or for purchase orders when BaseURL
            // contains /PurchaseOrders. It is always sent as PUT and matches the success text
            // without regard to case.
            int iExported = 0;
            bool vOK = false;
            string vLoginResp;
            string postUrl = "";
            string vJSON = "";
            pOutResponse = "";

            if (pOrdersIDAR == null || pOrdersIDAR.Length == 0)
            {
                pOutReason = "Orders AR is null or empty";
            }
            else
            {
                LoginTokenResp = GetLoginToken(out vLoginResp, out pOutReason);
                if (LoginTokenResp != null)
                {
                    if (pExported == true) iExported = 1;
                    vJSON = @"{" + "\"OrderIDs\":["
                               + string.Join(",", pOrdersIDAR) + "]," + "\"Exported\": " + iExported.ToString() + "}";

                    // For a purchase-order base, every "Order" in the body becomes "Purchase", so
                    // the key reads "PurchaseIDs" instead of "OrderIDs".
                    if (BaseURL.Contains("/PurchaseOrders"))
                    {
                        vJSON = vJSON.Replace("Order", "Purchase");

                    }

                    // Example: a base of …/PurchaseOrders gives
                    // …/PurchaseOrdersOrders/SetQuickBookStatus. The "/OrdersOrders" forms do not
                    // match there, because "Purchase" rather than "/" precedes them, so only the
                    // last replace applies and yields …/PurchaseOrders/SetQuickBookStatus.
                    postUrl = BaseURL + "Orders/SetQuickBookStatus";
                    postUrl = postUrl.Replace("/OrdersOrders", "/Orders");
                    postUrl = postUrl.Replace("/ordersorders", "/Orders");
                    postUrl = postUrl.Replace("/Ordersorders", "/Orders");
                    postUrl = postUrl.Replace("/ordersOrders", "/Orders");
                    postUrl = postUrl.Replace("/PurchaseOrdersOrders", "/PurchaseOrders");
                    pOutResponse = SCPostPut(postUrl, vJSON, LoginTokenResp.access_token, out pOutReason, "PUT", 120000);

                    //{"Success":"Orders successfully marked as downloaded"}
                    vOK = pOutResponse.ToLower().Contains("orders successfully marked");
                }
            }
            FnDebug("Set QB Exported On Off IDs=" + vJSON + " On/Off=" + pExported.ToString() + " response=" + pOutResponse);
            return vOK;
        }
        #region generic



        //Login methos to obtain the Token, which we can use while post/get the data to SellerCloud API's

        private TokenResponse GetLoginToken(out string pLoginResponseStr, out string pOutReason)
        {
            // Returns the deserialized token, or null when the credentials are missing, the login
            // call fails or the reply cannot be parsed. In each of those cases pOutReason says
            // why.
            TokenResponse tokenResp = null;
            pOutReason = "";
            pLoginResponseStr = "";
            string postData;

            try
            {
                // All three settings must be non-empty before any request is made.
                if (this.UserName == "" || this.Password == "" || this.BaseURL == "")
                {
                    pOutReason = "Get Login Token Err=Credentials or URL missing";
                    goto EndProc;
                }

                postData = Newtonsoft.Json.JsonConvert.SerializeObject(new
                {
                    username = UserName,
                    password = Password
                });

                // The token endpoint sits at the API root. /purchaseorders is stripped first
                // because the /orders pattern cannot match inside it: "e" rather than "/" stands
                // before "orders". For example, …/api/PurchaseOrders/token becomes …/api/token.
                string vLoginURL = string.Format("{0}/token", BaseURL);
                vLoginURL = Regex.Replace(vLoginURL, @"/purchaseorders", "", RegexOptions.IgnoreCase);
                vLoginURL = Regex.Replace(vLoginURL, @"/orders", "", RegexOptions.IgnoreCase);

                // No token is passed, so SCPostPut sends the credentials without an Authorization
                // header.
                pLoginResponseStr = SCPostPut(vLoginURL, postData, null, out pOutReason);

                // An empty reply means SCPostPut failed and has already set pOutReason, so nothing
                // is deserialized.
                if (pLoginResponseStr == "") goto EndProc;

                tokenResp = JsonConvert.DeserializeObject<TokenResponse>(pLoginResponseStr);
                // Only the next-expiry time is refreshed here; TokenDT is not set in this method.
                TokenNextExpireDT = System.DateTime.Now.AddMinutes(TokenExpireMins - 1);

            }
            catch (Exception ex)
            {
                string sInner = "";
                pOutReason = "Get Login Token Err=" + ex.Message;
                if (ex.InnerException != null)
                {
                    pOutReason += " " + ex.InnerException.Message;
                }
                if (Program.myTesting == true)
                {
                    Debugger.Break();
                }
                FnDebug(ex.ToString() + sInner);
            }

            EndProc:
            FnDebug("Get Login Token Exit " + " Reason=" + pOutReason);
            return tokenResp;
        }

        public string Process(string[] args, out string pOutReason, string pURLParms = "", string pType = "")
        {
            // Returns the merged order JSON from FetchOrders, or an empty string on failure or
            // when nothing matched. In both cases pOutReason explains.
            pOutReason = "";
            string shippingListParm = "";
            string paymentStatusParm = "";
            string orderIDsParm = "";
            List<string> orderStatuses = new List<string>();
            string resp = "";


            try
            {
                Program.ProdPath = ProdPathSet;
                FnDebug("Process Entered Args=" + string.Join(" ", args) + " URL=" + BaseURL + " URLParms=" + pURLParms + "Build=" + Assembly.GetExecutingAssembly().GetName().Version.ToString());
                var parmDict = new Dictionary<string, string>();
                // When the first argument starts with ";", every argument is ignored, so the fetch
                // runs with no filters from the arguments.
                if (string.Join("", args).StartsWith(";") == false)
                {
                    foreach (var arg in args)
                    {
                        // Each argument is split on "=" and its key is upper-cased, so keys match
                        // in any case. "Key" alone gets a null value, and text after a second "="
                        // is dropped. A repeated key makes Add throw, which the catch turns into
                        // an empty result.
                        string[] tmp = arg.Split('=');
                        if (tmp.Length == 1) Array.Resize(ref tmp, 2);
                        if (tmp[0].StartsWith(";") == false)
                            parmDict.Add(tmp[0].ToUpper(), tmp[1]);
                    }
                }

                if (pType != "PO")
                {
                    // Enum ToString gives member names, so the lists hold words such as
                    // "InProcess" rather than numbers.
                    orderStatuses = new List<string> { OrderStatusCode.ShoppingCart.ToString(), OrderStatusCode.InProcess.ToString(), OrderStatusCode.Completed.ToString() };
                }
                else
                {
                    orderStatuses = new List<string> { PurchaseStatusEn.Completed.ToString(), PurchaseStatusEn.Received.ToString(), PurchaseStatusEn.Pending.ToString() };
                }
                string vFromOrderDateParm = "";
                string vToOrderDateParm = "";
                string vOrderStatusParm = "";

                if (parmDict.ContainsKey("FromOrderDate".ToUpper()))
                    vFromOrderDateParm = parmDict["FromOrderDate".ToUpper()];
                if (parmDict.ContainsKey("ToOrderDate".ToUpper()))
                    vToOrderDateParm = parmDict["ToOrderDate".ToUpper()];
                // Known names are normalized to the enum spelling; any other value is kept as
                // typed. The raw comma-separated text, not this list, is what goes into the query.
                if (parmDict.ContainsKey("OrderStatus".ToUpper()))
                {
                    orderStatuses = new List<string>();
                    string[] vOrderStatusAR = parmDict["OrderStatus".ToUpper()].Split(',');
                    vOrderStatusParm = parmDict["OrderStatus".ToUpper()];

                    foreach (string s in vOrderStatusAR)
                    {
                        string ss = s.ToUpper();
                        if (ss == OrderStatusCode.Completed.ToString().ToUpper()) orderStatuses.Add(OrderStatusCode.Completed.ToString());
                        else if (ss == OrderStatusCode.InProcess.ToString().ToUpper()) orderStatuses.Add(OrderStatusCode.InProcess.ToString());
                        else if (ss == OrderStatusCode.ShoppingCart.ToString().ToUpper()) orderStatuses.Add(OrderStatusCode.ShoppingCart.ToString());
                        else orderStatuses.Add(s);
                    }

                }
                // When both OrderStatus and PurchaseStatusEn are given, this block runs second, so
                // its text replaces the OrderStatus value sent to FetchOrders.
                if (parmDict.ContainsKey("PurchaseStatusEn".ToUpper()))
                {
                    orderStatuses = new List<string>();
                    string[] vOrderStatusAR = parmDict["PurchaseStatusEn".ToUpper()].Split(',');

                    vOrderStatusParm = parmDict["PurchaseStatusEn".ToUpper()];

                    foreach (string s in vOrderStatusAR)
                    {
                        string ss = s.ToUpper();
                        if (ss == PurchaseStatusEn.Completed.ToString().ToUpper()) orderStatuses.Add(PurchaseStatusEn.Completed.ToString());
                        else if (ss == PurchaseStatusEn.Received.ToString().ToUpper()) orderStatuses.Add(PurchaseStatusEn.Received.ToString());
                        else if (ss == PurchaseStatusEn.Ordered.ToString().ToUpper()) orderStatuses.Add(PurchaseStatusEn.Ordered.ToString());
                        else orderStatuses.Add(s);
                    }

                }

                List<string> vShippingListAR = new List<string> { OrderShippingStatus.FullyShipped.ToString() };
                if (parmDict.ContainsKey("ShippingStatus".ToUpper()))
                {
                    shippingListParm = parmDict["ShippingStatus".ToUpper()];
                    vShippingListAR = new List<string>();
                    foreach (string s in parmDict["ShippingStatus".ToUpper()].Split(','))
                        vShippingListAR.Add(s);
                }

                List<string> vPaymentStatusAR = new List<string>();
                if (parmDict.ContainsKey("PaymentStatus".ToUpper()))
                {
                    paymentStatusParm = parmDict["PaymentStatus".ToUpper()];
                    vPaymentStatusAR = new List<string>();
                    foreach (string s in parmDict["PaymentStatus".ToUpper()].Split(','))
                        vPaymentStatusAR.Add(s);
                }

                List<string> vOrderIDsAR = new List<string>();
                if (parmDict.ContainsKey("orderIDs".ToUpper()))
                {
                    orderIDsParm = parmDict["orderIDs".ToUpper()];
                    vOrderIDsAR = new List<string>();
                    foreach (string s in parmDict["orderIDs".ToUpper()].Split(','))
                        vOrderIDsAR.Add(s);
                }

                // Only the raw parameter strings are passed on; FetchOrders builds the query from
                // them and ignores them when pURLParms is set.
                resp = FetchOrders(out pOutReason
                    , vFromOrderDateParm, vToOrderDateParm
                    , vOrderStatusParm  //{completed in process}
                    , shippingListParm
                    , paymentStatusParm
                    , orderIDsParm
                    , pURLParms
                    , pType);

                // An empty result is reported as nothing downloaded, keeping FetchOrders' own
                // reason after the message.
                if (resp == "")
                {
                    pOutReason = "nothing downloaded - no order meet criteria " + pOutReason;
                }
            }
            catch (Exception ex)
            {
                string sInner = "";
                if (ex.InnerException != null) sInner = ex.InnerException.Message;
                pOutReason = "Process Err=" + ex.Message + " " + sInner;
                if (Program.myTesting == true)
                {
                    Debugger.Break();
                }
                FnDebug(ex.ToString() + sInner);
                return "";
            }



            FnDebug("Process Exit " + pOutReason);
            return resp;
        }

        /// <summary>
        /// Called by Process that goes out and retrieves orders
        /// </summary>
        public string FetchOrders(out string pOutReason, string pFromOrderDate = ""
            , string pToOrderDate = ""
            , string pOrderStatus = ""
            , string pShippingStatus = ""
            , string pPaymentStatus = ""
            , string pOrderIDs = ""
            , string pURLParms = ""
            , string pType = "")
        {
            // Pages through the order or purchase-order list. It appends each page's items to the
            // first page's JSON and returns the combined text, or an empty string on failure.
            pOutReason = "";
            string resp = "";
            int pageNumber = 0;
            string tmpResp = "";

            try
            {
                tmpResp = "";
                string vLoginResp = "";
                // One login serves every page of this fetch.
                LoginTokenResp = GetLoginToken(out vLoginResp, out pOutReason);
                if (LoginTokenResp == null) goto EndProc;
                pageNumber = 1;
                var getOrderResponses = new List<Orders>();

                resp = "";
                do
                {
                    // Example for a base of …/api/PurchaseOrders with pType "PO":
                    // …/PurchaseOrders/orders?… is not matched by the /orders/orders pattern,
                    // becomes …/PurchaseOrders/PurchaseOrders?… and then collapses to
                    // …/PurchaseOrders?pageNumber=1&pageSize=10000.
                    string URLCon = string.Format("{0}/orders?pageNumber={1}&pageSize={2}", BaseURL, pageNumber, PageSize);
                    URLCon = Regex.Replace(URLCon, @"/orders/orders", "/orders", RegexOptions.IgnoreCase);
                    if (pType == "PO")
                        URLCon = URLCon.Replace("/orders?", "/PurchaseOrders?");

                    URLCon = URLCon.Replace("/PurchaseOrders/PurchaseOrders", "/PurchaseOrders");

                    // The format above always puts "?" in the URL, so every extra parameter is
                    // joined with "&".
                    string sURLConLink = "?";
                    if (URLCon.Contains("?"))
                        sURLConLink = "&";

                    // Caller-supplied URL parameters replace all the date, status and ID filters
                    // below; none of them are added in that case.
                    if (pURLParms != "")
                    {
                        //probably do not have to do this. Transport class should weed out leading ? and &. Do harmless anyway
                        pURLParms = pURLParms.TrimStart(new char[] { '?' }); ;
                        pURLParms = pURLParms.TrimStart(new char[] { '&' }); ;
                        URLCon = URLCon + sURLConLink + pURLParms;
                        sURLConLink = "&";
                    }
                    else
                    {
                        DateTime fromOrderDate;
                        // A date that fails to parse is left out silently, and the time is sent in
                        // the yyyy-MM-ddTHH:mm:ss form.
                        if (pFromOrderDate != "" && DateTime.TryParse(pFromOrderDate, out fromOrderDate))
                        {
                            URLCon = URLCon + sURLConLink + "createdOnFrom=" + fromOrderDate.ToString("yyyy-MM-ddTHH:mm:ss");
                            sURLConLink = "&";
                        }
                        DateTime toOrderDate;
                        if (pToOrderDate != "" && DateTime.TryParse(pToOrderDate, out toOrderDate))
                        {
                            URLCon = URLCon + sURLConLink + "createdOnTo=" + toOrderDate.ToString("yyyy-MM-ddTHH:mm:ss");
                            sURLConLink = "&";
                        }

                        if (pOrderStatus != "")
                        {
                            URLCon = URLCon + sURLConLink + "orderStatus=" + pOrderStatus;
                            sURLConLink = "&";
                        }
                        if (pShippingStatus != "")
                        {
                            URLCon = URLCon + sURLConLink + "shippingStatus=" + pShippingStatus;
                            sURLConLink = "&";
                        }
                        if (pPaymentStatus != "")
                        {
                            URLCon = URLCon + sURLConLink + "paymentStatus=" + pPaymentStatus;
                            sURLConLink = "&";
                        }

                        if (pOrderIDs != "")
                        {
                            // A dash in the ID list stops the fetch before any request. resp is
                            // still empty at that point, so the result is empty with a "Not
                            // Supported" reason.
                            if (pOrderIDs.Contains("-"))
                            {
                                pOutReason = "Not Supported " + pOrderIDs;
                                goto EndProc;
                            }
                            URLCon = URLCon + sURLConLink + "OrderIDs=" + pOrderIDs;
                            sURLConLink = "&";
                        }

                    }


                    tmpResp = SCGET(URLCon, LoginTokenResp.access_token, out pOutReason);
                    string vTS = System.DateTime.Now.ToString("yyyyMMdd_HHmmss_fffff");
                    // Each raw page is saved before any change, to a file named from ProdPath,
                    // pType, a timestamp and the page number.
                    System.IO.File.WriteAllText((Program.ProdPath + "~SellerCloudRestAPI_" + pType + vTS + "_" + pageNumber.ToString() + ".json"), tmpResp);

                    // A null ShipDate is replaced with a fixed date before deserializing, and the
                    // replaced text is what gets merged and returned.
                    tmpResp = tmpResp.Replace(@"ShipDate"":null", @"ShipDate"":""1990-01-01""");
                    OrderResponse vOrder = JsonConvert.DeserializeObject<OrderResponse>(tmpResp);
                    if (resp == "")
                        resp = tmpResp;
                    else
                    {//if ret has no orders in it then we are done
                        // On later pages, a page without any OrderSourceOrderID is treated as
                        // holding no orders, and the loop ends without merging it.
                        if (tmpResp.Contains("OrderSourceOrderID") == false)
                        {
                            break; //do while
                        }
                        // For pages shaped like {"Items":[…],"TotalResults":n}, cutting two
                        // characters before "TotalResults" drops "],", and skipping ten characters
                        // of the next page drops its {"Items":[, so the items join into one array.
                        // Without "TotalResults", IndexOf gives -1, Substring throws, and the
                        // catch returns empty.
                        int iloc = resp.IndexOf("\"TotalResults\":");
                        string preStr = resp.Substring(0, iloc - 2);
                        string str2 = tmpResp.Substring(10);
                        string entireRet = preStr + "," + str2;
                        resp = entireRet;
                    }

                    // The loop ends on an empty page, when a page has no OrderSourceOrderID, or
                    // after page 99, because pageNumber must stay below 100.
                    if (tmpResp == "") break; //do while
                    //({"TotalResults":          - this means no more

                    pageNumber += 1;
                } while (pageNumber < 100 && tmpResp != "" && tmpResp.Contains("OrderSourceOrderID"));


                // The merged result is also saved to one file per run, named with a
                // second-resolution timestamp.
                System.IO.File.WriteAllText((Program.ProdPath + "_SellerCloud_Entire_" + pType + System.DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".json"), resp);

            }
            catch (Exception ex)
            {
                string sInner = "";
                if (ex.InnerException != null) sInner = ex.InnerException.Message;
                if (Program.myTesting == true)
                {
                    Debugger.Break();
                }
                FnDebug(ex.ToString() + sInner);
                pOutReason = "Fetch Orders Err=" + ex.ToString() + sInner;
                return string.Empty;
            }
            EndProc:
            FnDebug("Fetch Orders Exit " + pOutReason);
            return resp;
        }



        /// <summary>
        /// Replaces all the unknown codes in resposnes
        /// </summary>
        public string ReplaceSmartChars(string pS)
        {
            // Maps typographic characters in API replies to plain ASCII. Curly double quotes
            // become an apostrophe rather than a straight quote, so the change cannot end a JSON
            // string early. For example, 90° becomes 90 degrees. Any exception makes the result an
            // empty string.
            string vR = pS;
            try
            {
                vR = Regex.Replace(vR, @"[‘’‚‛′]", "'");
                vR = Regex.Replace(vR, @"[“”„″]", "'");
                vR = Regex.Replace(vR, @"…", "...");
                vR = Regex.Replace(vR, @"[–—]", "-");
                vR = Regex.Replace(vR, @"―", "-");
                vR = Regex.Replace(vR, @"‗", "-");
                vR = Regex.Replace(vR, @"ˆ", "^");
                vR = Regex.Replace(vR, @"‹", "<");
                vR = Regex.Replace(vR, @"›", ">");
                vR = Regex.Replace(vR, "[˜\u00A0]", " ");
                vR = Regex.Replace(vR, @"[½]", "1/2");
                vR = Regex.Replace(vR, @"[¼]", "1/4");
                vR = Regex.Replace(vR, @"[•]", "*");
                vR = Regex.Replace(vR, @"[°]", " degrees");
            }
            catch (Exception ex)
            {
                string sInner = "";
                if (ex.InnerException != null) sInner = ex.InnerException.Message;
                if (Program.myTesting == true)
                {
                    Debugger.Break();
                }
                FnDebug(ex.ToString() + sInner);
                return string.Empty;
            }

            return vR;
        }
        #endregion

        //GET method to obtain the data from SellerCloud API
        private string SCGET(string pURL, string pToken, out string pOutReason
            , int pTimeOut = 120000)
        {
            // Sends an authorized GET and returns the body after ReplaceSmartChars. On a
            // WebException it returns an empty string and sets pOutReason.
            string responseString = "";
            HttpWebRequest request = null;
            response = null;
            rdr = null;
            pOutReason = "";

            FnDebug("Begin ApiCaller Get: " + pURL);
            // Create sits outside the try, so a malformed URL throws straight to the caller rather
            // than being reported in pOutReason.
            request = (HttpWebRequest)WebRequest.Create(pURL);
            request.Method = "GET";
            request.Timeout = pTimeOut;
            request.ContentType = "application/json";
            request.Headers.Add("Authorization", "Bearer " + pToken);
            try
            {
                response = (HttpWebResponse)request.GetResponse();
                rdr = new StreamReader(response.GetResponseStream());
                responseString = rdr.ReadToEnd();
                rdr.Close();
                response.Close();
                FnDebug("End ApiCaller Get: " + pURL);
                // Only GET replies pass through this cleanup; SCPostPut returns its replies
                // unchanged.
                responseString = ReplaceSmartChars(responseString);
            }
            catch (WebException ex)
            {
                string sInner = "";
                if (ex.InnerException != null) sInner = ex.InnerException.Message;
                if (Program.myTesting == true)
                {
                    Debugger.Break();
                }
                FnDebug(ex.ToString() + sInner);
                pOutReason = "SC Get Orders Err=" + ex.ToString() + sInner;
                return string.Empty;
            }
            FnDebug("SC Get Orders exit " + pOutReason);
            return responseString;
        }


        //Generic method to POST/PUT data to seller cloud
        private string SCPostPut(string url, string input, string pToken, out string pOutReason
            , string pHttpMethod = "POST"
            , int pTimeOut = 120000)
        {
            // Sends the body with the given method and returns the reply text, or an empty string
            // when a WebException occurs, with pOutReason set.
            request = null;
            response = null;
            rdr = null;
            pOutReason = "";
            string result = "";

            try
            {
                FnDebug("Begin ApiCaller " + pHttpMethod + " URL=" + url);
                request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = pHttpMethod;
                request.Timeout = pTimeOut;
                request.ContentType = "application/json";

                // A null token, as used by the login call, sends no Authorization header at all.
                if (pToken != null)
                {
                    request.Headers.Add("Authorization", string.Format("Bearer {0}", pToken));
                }
                // An empty input sends no body; the request stream is opened only when there is
                // something to write.
                if (input != "")
                {
                    using (var streamWriter = new StreamWriter(request.GetRequestStream()))
                    {
                        streamWriter.Write(input);
                        streamWriter.Flush();
                        streamWriter.Close();
                    }
                }
                response = (HttpWebResponse)request.GetResponse();
                rdr = new StreamReader(response.GetResponseStream());
                result = rdr.ReadToEnd();
                rdr.Close();
                response.Close();
                FnDebug("End ApiCaller " + pHttpMethod + " URL = " + url);
            }
            catch (WebException ex)
            {
                string sInner = "SC Post Put err=" + ex.Message;
                if (ex.InnerException != null) sInner = sInner + " " + ex.InnerException.Message;
                if (Program.myTesting == true)
                {
                    Debugger.Break();
                }
                // The stack trace is added to the reason for every web error except a 401, which
                // keeps the message short when the credentials are rejected.
                if (sInner.Contains("(401) Unauthorized") == false && ex.StackTrace != null)
                {
                    sInner = sInner + " " + ex.StackTrace;
                }
                FnDebug(ex.ToString() + sInner);
                pOutReason = ("SC Post Put Err=" + ex.Message + " " + sInner);
                result = "";
            }
            FnDebug("SC Post Put exit " + pOutReason + " Method=" + pHttpMethod + " URL=" + url);
            return result;
        }



        /// <summary>
        /// Appends one timestamped line to a log file named by day. Because the same file is
        /// reopened for each message, every line is on disk as soon as the call returns. An IO
        /// failure here reaches the caller, even from inside a catch block.
        /// </summary>
        private static void FnDebug(string pMsg)
        {
            string path = Program.ProdPath;
            string logFile = "Debug_SellerCloudAPI_" + DateTime.Now.ToString("yyyyMMdd") + ".log";
            string fullpath = "";
            if (path == "") path = AppPath;
            // Ensures a trailing backslash, so a ProdPath such as C:\logs and one such as C:\logs\
            // both yield the same file.
            if (!path.EndsWith(@"\")) path += @"\";
            fullpath = path + logFile;
            lock (myLock)
            {
                // FileMode.Append creates the file when it does not exist yet, so the first
                // message of a day starts a new log.
                FileStream fs = File.Open(fullpath, FileMode.Append);
                StreamWriter writer = new StreamWriter(fs);
                writer.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "\t" + pMsg);
                writer.Flush();
                writer.Close();
                fs.Close();
                writer.Dispose();
                fs.Dispose();
            }
        }


    }


    //Login class object to return the token which can be used while accessing these API's. Response of the Login API.
    public class TokenResponse
    {
        /// <summary>
        /// The bearer token that SCGET and SCPostPut send; the other properties are filled from the
        /// login reply and are not read in this code.
        /// </summary>
        public string access_token { get; set; }
        public string token_type { get; set; }
        public string username { get; set; }

        /// <summary>
        /// The expiry time set in GetLoginToken comes from TokenExpireMins, not from this value.
        /// </summary>
        public float expires_in { get; set; }

    }



}
