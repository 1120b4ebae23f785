/*
 * Handles the Veeroute reply to an order status request inside an exchange step. The body is read
 * as text, an error reply becomes an exception, and any other reply is passed on to later steps
 * through the shared variables dictionary.
 */
using System;
using System.Collections.Generic;
using System.Net;
using GaldaTix.Utils.Net;

namespace GaldaTix.MarketExchange
{
    public static partial class TmsVeerouteExchangeUtils
    {
        #region Тестовая Выгрузка из Market в Veeroute -- Get Order Statuses

        /// <summary>
        /// Ответ на orders/getOrderStatuses: ошибка API - исключение, иначе ответ кладется в переменную "orderStatuses" очереди
        /// </summary>
        private static void VeerouteGetOrderStatusesResponceReceived(HttpWebResponse response, Dictionary<string, object> variables)
        {
            var responseString = RequestUtils.ReadResponseAsString(response);

            // If an error body yields no items, no exception is thrown and the body is stored like
            // a normal reply.
            if (responseString != null && responseString.Contains("<error>"))
            {
                var apiErrors = VeerouteErrors.GetFromApiResponse(responseString);
                if (apiErrors != null && apiErrors.Items != null && apiErrors.Items.Count != 0)
                {
                    throw new InvalidOperationException(string.Format("Ошибка получения статусов заказов [{0}] {1}",
                        apiErrors.Items[0].ErrorCode, apiErrors.Items[0].ErrorMessage));
                }
            }

            variables["orderStatuses"] = responseString;
        }

        #endregion
    }
}
