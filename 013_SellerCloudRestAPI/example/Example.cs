// Example caller of the SellerCloudRestAPI library: downloads orders, lists warehouses, sets one
// quantity and marks the downloaded orders exported, printing what each call returned.
// Usage: SellerCloudExample.exe <BaseURL ending in /rest/api/orders> <user> <password> <folder/> <sku> <qty> [KEY=VALUE ...]
using Newtonsoft.Json;
using SellerCloudRestAPI;
using System;
using System.Collections.Generic;
using System.Linq;

namespace SellerCloudExample
{
    public static class Example
    {
        public static int Main(string[] args)
        {
            if (args.Length < 6)
            {
                Console.WriteLine("Usage: SellerCloudExample.exe <BaseURL> <user> <password> <folder/> <sku> <qty> [KEY=VALUE ...]");
                // Fewer than six arguments print usage and exit with 2, before any request.
                return 2;
            }
            var sc = new Program { BaseURL = args[0], UserName = args[1], Password = args[2], ProdPathSet = args[3] };
            string reason;

            // Arguments after the sixth go to Process as KEY=VALUE filters.
            string json = sc.Process(args.Skip(6).ToArray(), out reason);
            // An empty string from Process means nothing was downloaded, so an empty list is used
            // rather than deserializing "".
            var orders = json == "" ? new List<Orders>() : JsonConvert.DeserializeObject<OrderResponse>(json).Items;
            Console.WriteLine("Process: " + orders.Count + " orders (" + string.Join(",", orders.Select(o => o.OrderSourceOrderID)) + ") reason=" + reason);
            Console.WriteLine(json);

            Dictionary<string, string> warehouses;
            bool ok = sc.SCGetWareHouses(out warehouses, out reason);
            // The dictionary can come back null, so it is guarded before printing.
            Console.WriteLine("SCGetWareHouses: " + ok + " " + (warehouses == null ? "" : string.Join(", ", warehouses.Select(w => w.Key + "=" + w.Value))) + " reason=" + reason);

            if (ok && warehouses.Count > 0)
            {
                // The quantity is parsed with the invariant culture, so "12.5" reads the same
                // under any locale. Keys and Values of a Dictionary enumerate in the same order,
                // so the warehouse value sent and the name printed belong to one entry.
                ok = sc.SCUpdateQty(out reason, decimal.Parse(args[5], System.Globalization.CultureInfo.InvariantCulture), args[4], warehouses.Values.First());
                Console.WriteLine("SCUpdateQty: " + ok + " " + args[4] + " in " + warehouses.Keys.First() + " reason=" + reason);
            }

            string response;
            // Uses the internal ID of each downloaded order, not OrderSourceOrderID.
            ok = sc.SetExportedOnOff(out reason, orders.Select(o => o.ID.ToString()).ToArray(), out response);
            Console.WriteLine("SetExportedOnOff: " + ok + " " + response + " reason=" + reason);
            // Exits with 0 whatever the calls returned; their outcome is only printed.
            return 0;
        }
    }
}
