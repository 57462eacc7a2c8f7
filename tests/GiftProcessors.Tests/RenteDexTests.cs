/*
 * Exercises the RenteDex gift-card client end to end against a local gateway, calling
 * ProcessRequest the way a caller does. Each call goes through Sdk, which overwrites the static
 * AuthSettings and builds a fresh RenteDex, so credentials always come from the most recent Sdk
 * call. Cards come from NewCard, so each test starts on cards that no earlier test has touched.
 * The assertions trace balances step by step through activation, funding, redemption, holds,
 * voids, transfers and history. They also check which errors or exceptions come back for bad
 * credentials, missing fields and gateway refusals.
 */
using System;
using System.Linq;
using ca.renvolia.giftcards.sdk;
using ca.renvolia.platforms.promo;
using Xunit;
using T = ca.renvolia.platforms.promo.GiftCardRequest.TransactionTypes;
using C = ca.renvolia.platforms.promo.GiftCardResponse.ResponseCodes;

namespace GiftProcessors.Tests
{
    /// <summary>
    /// Library 038: RenteDex.ProcessRequest as a caller uses it (AuthSettings set first), against the
    /// gateway stand-in at the address RenteDex.devprefs names (http://127.0.0.1:47038).
    /// </summary>
    [Collection("gift")]
    public class RenteDexTests
    {
        /// <summary>
        /// One shared instance, so every NewCard call draws from a single sequence.
        /// </summary>
        static readonly Random Numbers = new Random();

        /// <summary>
        /// The parameter binds the class to the "gift" collection's shared fixture; nothing from it
        /// is kept.
        /// </summary>
        public RenteDexTests(GiftFixture fx)
        {
        }

        /// <summary>
        /// AuthSettings is static, so this changes the credentials for every RenteDex until the
        /// next Sdk call; for example, after Sdk("other") the wrong key stays in force for
        /// wrongKey.ProcessRequest.
        /// </summary>
        static RenteDex Sdk(string key = "KEY-038", string user = "client1")
        {
            RenteDex.AuthSettings = new APIAuthSettings { APIUser = user, APIKey = key };
            return new RenteDex();
        }

        /// <summary>
        /// Always uses the default credentials and ClientId "client1"; amount 0 and null references
        /// are passed when a type such as BALANCE needs none.
        /// </summary>
        static GiftCardResponse Run(T type, string card, int amount = 0, string original = null, string target = null)
        {
            return Sdk().ProcessRequest(new GiftCardRequest { TransactionType = type, CardNumber = card, ClientId = "client1", Amount = amount, OriginalTransRef = original, TargetCardNumber = target });
        }

        /// <summary>
        /// "60" plus nine digits from 100000000 to 999999998 (Next's upper bound is exclusive)
        /// gives an 11-character card number.
        /// </summary>
        static string NewCard() { return "60" + Numbers.Next(100000000, 999999999); }

        [Fact]
        public void Activate_fund_redeem_and_balance_move_the_card_balance()
        {
            string card = NewCard();
            var activate = Run(T.ACTIVATE, card, 2500);
            Assert.Equal(C.SUCCESS, activate.ResponseCode);
            Assert.Equal(2500, activate.Balance);
            Assert.False(string.IsNullOrEmpty(activate.AuthCode));
            Assert.Equal(3500, Run(T.FUND, card, 1000).Balance);
            var redeem = Run(T.REDEEM, card, 1200);
            Assert.Equal(1200, redeem.ApprovedAmount);
            Assert.Equal(2300, redeem.Balance);
            // 9900 exceeds the 2300 balance and is refused; the next step's -200 (2300 - 2500)
            // shows the refused redeem left the balance unchanged.
            Assert.Equal(C.INSUFFICIENT_FUNDS, Run(T.REDEEM, card, 9900).ResponseCode);
            // A forced redeem is allowed to take the balance below zero.
            Assert.Equal(-200, Run(T.REDEEM_FORCED, card, 2500).Balance);
            Assert.Equal(300, Run(T.CREDIT_REFUND, card, 500).Balance);
            Assert.Equal(300, Run(T.BALANCE, card).Balance);
            Assert.Equal(0, Run(T.EMPTY_CARD, card).Balance);
            // CREDIT_ACTIVATE runs on a separate new card, so the emptied card above is not
            // reused.
            Assert.Equal(C.SUCCESS, Run(T.CREDIT_ACTIVATE, NewCard(), 700).ResponseCode);
        }

        [Fact]
        public void Pre_auth_holds_until_completed_or_cancelled()
        {
            string card = NewCard();
            Run(T.ACTIVATE, card, 2000);
            var hold = Run(T.PREAUTH, card, 800);
            // The 800 hold is taken off the available balance at once: 2000 - 800 = 1200.
            Assert.Equal(1200, hold.Balance);
            // Completing for 500 with the hold's AuthCode charges only 500 and releases the other
            // 300: 2000 - 500 = 1500.
            Assert.Equal(1500, Run(T.PREAUTH_COMPLETE, card, 500, hold.AuthCode).Balance);
            // After completion the hold no longer exists, so cancelling it by the same code is
            // NOT_FOUND.
            Assert.Equal(C.NOT_FOUND, Run(T.PREAUTH_CANCEL, card, 0, hold.AuthCode).ResponseCode);
            var second = Run(T.PREAUTH, card, 600);
            // Cancelling the second 600 hold returns the balance to 1500.
            Assert.Equal(1500, Run(T.PREAUTH_CANCEL, card, 0, second.AuthCode).Balance);
        }

        [Fact]
        public void Void_and_commit_act_once_on_the_named_transaction()
        {
            string card = NewCard();
            Run(T.ACTIVATE, card, 2000);
            var redeem = Run(T.REDEEM, card, 700);
            // Voiding the 700 redeem by its AuthCode restores 2000; a second void of the same code
            // is NOT_FOUND, so each void acts only once.
            Assert.Equal(2000, Run(T.VOID, card, 0, redeem.AuthCode).Balance);
            Assert.Equal(C.NOT_FOUND, Run(T.VOID, card, 0, redeem.AuthCode).ResponseCode);
            var fund = Run(T.FUND, card, 300);
            Assert.Equal(C.SUCCESS, Run(T.COMMIT, card, 0, fund.AuthCode).ResponseCode);
            Assert.Equal(C.NOT_FOUND, Run(T.COMMIT, card, 0, fund.AuthCode).ResponseCode);
        }

        [Fact]
        public void Balance_transfer_and_history()
        {
            string from = NewCard(), to = NewCard();
            Run(T.ACTIVATE, from, 1500);
            Run(T.ACTIVATE, to, 100);
            // No amount is given: the whole 1500 moves, leaving the source at 0 and the target at
            // 100 + 1500 = 1600.
            var transfer = Run(T.BALANCE_TRANSFER, from, 0, null, to);
            Assert.Equal(0, transfer.Balance);
            Assert.Equal(1600, transfer.TargetCardBalance);
            var history = Run(T.TRANSACTION_HISTORY, to);
            // The target card's history lists its own entries in order, and the transfer appears
            // with the amount received.
            Assert.Equal(new[] { "Activate:100", "BalanceTransfer:1500" }, history.TransactionHistory.Select(h => h.TransType + ":" + h.Amount));
        }

        [Fact]
        public void Credentials_and_required_fields_are_checked_before_the_gateway()
        {
            // A key made of a single space counts as missing, and INVALID_API_CREDENTIALS comes
            // back before any field is checked.
            var noKey = Sdk(" ").ProcessRequest(new GiftCardRequest { TransactionType = T.REDEEM });
            Assert.Equal(C.INVALID_API_CREDENTIALS, noKey.ResponseCode);
            var invalid = Sdk().ProcessRequest(new GiftCardRequest { TransactionType = T.REDEEM });
            Assert.Equal(C.INVALID_REQUEST, invalid.ResponseCode);
            // Errors come back in this order: card number, client id, then the type-specific
            // amount.
            Assert.Equal(new[] { "Gift Card number is required", "Client Id is required", "Amount is required for REDEEM" }, invalid.Errors);
            foreach (var type in new[] { T.COMMIT, T.PREAUTH_COMPLETE, T.PREAUTH_CANCEL, T.VOID })
                Assert.Single(Run(type, NewCard()).Errors, e => e.StartsWith("Original Trans Ref is required"));
            Assert.Equal("Source Gift Card number is required for BALANCE TRANSFER", Run(T.BALANCE_TRANSFER, NewCard()).Errors.Single());
            // With card and client set, only the missing type is reported.
            Assert.Equal("Transaction Type is required", Sdk().ProcessRequest(new GiftCardRequest { CardNumber = "1", ClientId = "c" }).Errors.Single());
        }

        [Fact]
        public void Gateway_refusals_come_back_as_codes_or_as_the_reason_phrase()
        {
            Assert.Equal(C.CARD_NOT_ACTIVATED, Run(T.BALANCE, NewCard()).ResponseCode);
            string card = NewCard();
            Run(T.ACTIVATE, card, 1000);
            // The gateway declines this amount, and the client reports it as FAILED with the
            // gateway's text in ResponseDetail.
            var declined = Run(T.REDEEM, card, 151);
            Assert.Equal(C.FAILED, declined.ResponseCode);
            Assert.Equal("Declined", declined.ResponseDetail);
            RenteDex wrongKey = Sdk("other");
            // A refusal of the credentials by the gateway comes back as an exception whose Message
            // is the reason phrase, not as a response code.
            var refused = Assert.Throws<Exception>(() => wrongKey.ProcessRequest(new GiftCardRequest { TransactionType = T.BALANCE, CardNumber = card, ClientId = "client1" }));
            Assert.Equal("Unauthorized", refused.Message);
        }
    }
}
