using System;
using System.Collections.Generic;

namespace SellerCloudRestAPI
{
    //One page of the orders (or purchase orders) list, as read by FetchOrders.
    public class OrderResponse
    {
        public List<Orders> Items { get; set; }
        public int TotalResults { get; set; }
    }

    //One order of a page. FetchOrders swaps a null ShipDate for a date before reading it.
    public class Orders
    {
        public int ID { get; set; }
        public string OrderSourceOrderID { get; set; }
        public DateTime ShipDate { get; set; }
    }
}
