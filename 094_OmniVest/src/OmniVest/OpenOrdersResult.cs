/*
 * Carries a list of open orders as a serializable service result, with the list presized at
 * construction and filled one order at a time.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace OmniVest
{
    [DataContract]
    public class OpenOrdersResult : OmniVestResult
    {
        /// <summary>
        /// A negative capacity throws inside the try and is only logged, leaving Orders null, so
        /// later AddOrder calls fail and are logged as well.
        /// </summary>
        public OpenOrdersResult(Int32 capacity)
        {
            try
            {
                this.Orders = new List<OrderInfo>(capacity);
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        public void AddOrder(OrderInfo order)
        {
            try
            {
                this.Orders.Add(order);
            }
            catch (Exception ex)
            {
                ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
            }
        }

        [DataMember]
        public List<OrderInfo> Orders
        { get; set; }
    }
}
