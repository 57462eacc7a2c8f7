/*
 * Runs one gift card through activation, two redemptions, a balance check and a history query, and
 * prints each response; amounts travel in cents and are shown in dollars.
 */
using System;
using ca.renvolia.giftcards.sdk;
using ca.renvolia.platforms.promo;

namespace RenteDexExample
{
    /// <summary>
    /// Activates a card, redeems from it and reads its balance and history through RenteDex, at the
    /// gateway named in RenteDex.devprefs. Usage: RenteDexExample.exe [apiUser] [apiKey] [cardNumber]
    /// </summary>
    static class Program
    {
        static void Main(string[] args)
        {
            // Authentication is set statically before any RenteDex is created; missing arguments
            // fall back to placeholder credentials.
            RenteDex.AuthSettings = new APIAuthSettings { APIUser = args.Length > 0 ? args[0] : "client1", APIKey = args.Length > 1 ? args[1] : "YOUR_API_KEY" };
            // Without a card argument, an 11-digit number is built from 6 and the clock's month to
            // second, so repeated runs use different cards.
            string card = args.Length > 2 ? args[2] : "6" + DateTime.Now.ToString("MMddHHmmss");
            var sdk = new RenteDex();
            // Amounts are in cents: 2500 is $25.00 and 750 is $7.50.
            Show("activate $25.00", sdk.ProcessRequest(new GiftCardRequest { TransactionType = GiftCardRequest.TransactionTypes.ACTIVATE, CardNumber = card, ClientId = "client1", Amount = 2500 }));
            Show("redeem $7.50", sdk.ProcessRequest(new GiftCardRequest { TransactionType = GiftCardRequest.TransactionTypes.REDEEM, CardNumber = card, ClientId = "client1", Amount = 750 }));
            // No Amount is set, so the field keeps its default.
            Show("redeem without amount", sdk.ProcessRequest(new GiftCardRequest { TransactionType = GiftCardRequest.TransactionTypes.REDEEM, CardNumber = card, ClientId = "client1" }));
            Show("balance", sdk.ProcessRequest(new GiftCardRequest { TransactionType = GiftCardRequest.TransactionTypes.BALANCE, CardNumber = card, ClientId = "client1" }));
            GiftCardResponse history = sdk.ProcessRequest(new GiftCardRequest { TransactionType = GiftCardRequest.TransactionTypes.TRANSACTION_HISTORY, CardNumber = card, ClientId = "client1" });
            Show("history", history);
            foreach (var entry in history.TransactionHistory)
                Console.WriteLine("  {0} {1} {2:0.00}", entry.AuthCode, entry.TransType, entry.Amount / 100m);
        }

        static void Show(string what, GiftCardResponse response)
        {
            // When ResponseDetail is null, the Errors are printed instead, joined by semicolons;
            // Balance in cents is divided by 100, so 1750 prints 17.50.
            Console.WriteLine("{0}: {1} {2} balance {3:0.00} auth {4}", what, response.ResponseCode, response.ResponseDetail ?? string.Join("; ", response.Errors), response.Balance / 100m, response.AuthCode);
        }
    }
}
