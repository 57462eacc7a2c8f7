// Stand-in for the payment terminal behind the vendor's POSLink library (see POSLink.cs): it does the terminal's work
// in the calling process, one terminal (with its own open batch) per DestIP:DestPort.
// Rules:
// - Sale, return and force approve the requested amount plus the tip, with a generated auth code, reference number
//   and cryptogram; the approved ones join the open batch. The card presented is a VISA for credit, a debit card for
//   debit and an EBT card (swiped) for EBT.
// - Decline rule, by the cents of the amount of a sale, return or force: 51 declined by the host (000100), 52 the
//   customer cancels (100002), 53 no card before the timeout (100001).
// - A sale whose ExtData holds <TipRequest>1</TipRequest> and which carries no tip gets a 15% tip from the customer.
// - A credit sale of 50.00 or more with <GetSign>1</GetSign> and a SigSavePath takes a signature: the terminal saves
//   the points as <SigFileName> and the drawing as <SigFileName>.PNG in SigSavePath.
// - Void finds its original by OrigRefNum and tender in the open batch and voids it once. Adjust sets the tip (its
//   Amount) of a credit sale or force in the open batch. Anything not found, an amount that is not whole cents, an
//   unknown tender or transaction type is refused with 100010 and a text saying why.
// - Batch close (TransType 1) totals the batch (credit, debit; voided transactions left out; returns subtracted),
//   clears it and starts the next batch number. Cash is always 0 and EBT is in neither total.
// - The dialog (manage TransType 4) is answered by the customer pressing the button in the environment variable
//   POSLINK_DIALOG_BUTTON (default 1); "0" means no button is pressed before the timeout.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace POSLink
{
    internal sealed class Terminal
    {
        const string Refused = "100010";
        static readonly Dictionary<string, Terminal> Terminals = new Dictionary<string, Terminal>();
        static readonly Random Rng = new Random();

        sealed class Entry
        {
            public int Ref, TransType, TenderType;
            public long Amount, Tip;
            public string Auth;
            public bool Voided;
        }

        readonly List<Entry> _batch = new List<Entry>();
        int _batchNum = 1, _lastRef, _atc;
        internal readonly string Name;

        Terminal(string name)
        {
            Name = name;
        }

        internal static Terminal At(string address)
        {
            lock (Terminals)
            {
                Terminal terminal;
                if (!Terminals.TryGetValue(address, out terminal))
                    Terminals[address] = terminal = new Terminal(address);
                return terminal;
            }
        }

        static bool Cents(string text, out long value)
        {
            value = 0;
            return !string.IsNullOrEmpty(text) && text.All(char.IsDigit) && long.TryParse(text, out value);
        }

        static string Now()
        {
            return DateTime.Now.ToString("yyyyMMddHHmmss");
        }

        static PaymentResponse Refuse(string text)
        {
            return new PaymentResponse { ResultCode = Refused, ResultTxt = text, Message = text, Timestamp = Now() };
        }

        internal PaymentResponse Pay(PaymentRequest q)
        {
            lock (Terminals)
            {
                if (q.TenderType != 1 && q.TenderType != 2 && q.TenderType != 9)
                    return Refuse("TENDER NOT SUPPORTED");
                long amount;
                string ext = q.ExtData ?? string.Empty;
                switch (q.TransType)
                {
                    case 2:
                    case 3:
                    case 6:
                        if (!Cents(q.Amount, out amount) || amount == 0)
                            return Refuse("INVALID AMOUNT");
                        switch (amount % 100)
                        {
                            case 51:
                                return new PaymentResponse { ResultCode = "000100", ResultTxt = "DECLINED", Message = "DECLINED", HostCode = "05", HostResponse = "DO NOT HONOR", Timestamp = Now() };
                            case 52:
                                return new PaymentResponse { ResultCode = "100002", ResultTxt = "ABORTED", Message = "CANCELLED BY CUSTOMER", Timestamp = Now() };
                            case 53:
                                return new PaymentResponse { ResultCode = "100001", ResultTxt = "TIMEOUT", Message = "NO CARD PRESENTED", Timestamp = Now() };
                        }
                        long tip;
                        if (!Cents(q.TipAmt, out tip) && q.TransType == 2 && ext.Contains("<TipRequest>1</TipRequest>"))
                            tip = (amount * 15 + 50) / 100;
                        var entry = new Entry { Ref = ++_lastRef, TransType = q.TransType, TenderType = q.TenderType, Amount = amount, Tip = tip, Auth = Rng.Next(1000000).ToString("D6") };
                        _batch.Add(entry);
                        string sigFile = null;
                        if (q.TransType == 2 && q.TenderType == 1 && amount + tip >= 5000 && ext.Contains("<GetSign>1</GetSign>") && !string.IsNullOrEmpty(q.SigSavePath))
                            sigFile = SaveSignature(q.SigSavePath, "SIG" + entry.Ref.ToString("D6"));
                        return Approve(entry, entry.Ref, sigFile);
                    case 4:
                        Entry original = Find(q, e => true);
                        if (original == null)
                            return Refuse("ORIGINAL NOT FOUND");
                        original.Voided = true;
                        return Approve(original, ++_lastRef, null);
                    case 10:
                        if (!Cents(q.Amount, out amount))
                            return Refuse("INVALID AMOUNT");
                        Entry adjusted = Find(q, e => e.TenderType == 1 && (e.TransType == 2 || e.TransType == 6));
                        if (adjusted == null)
                            return Refuse("ORIGINAL NOT FOUND");
                        adjusted.Tip = amount;
                        return Approve(adjusted, adjusted.Ref, null);
                    default:
                        return Refuse("TRANS TYPE NOT SUPPORTED");
                }
            }
        }

        Entry Find(PaymentRequest q, Func<Entry, bool> fits)
        {
            return _batch.FirstOrDefault(e => e.Ref.ToString() == (q.OrigRefNum ?? string.Empty).Trim() && e.TenderType == q.TenderType && !e.Voided && fits(e));
        }

        PaymentResponse Approve(Entry entry, int refNum, string sigFile)
        {
            bool credit = entry.TenderType == 1, debit = entry.TenderType == 2;
            string cardType = credit ? "VISA" : debit ? "DEBIT" : "EBT";
            string label = credit ? "VISA CREDIT" : debit ? "US DEBIT" : string.Empty;
            string cvm = !credit ? "1" : sigFile != null ? "0" : "2";
            var ext = new StringBuilder();
            ext.Append("<EDCTYPE>" + (credit ? "CREDIT" : debit ? "DEBIT" : "EBT") + "</EDCTYPE>");
            ext.Append("<PLEntryMode>" + (credit || debit ? "4" : "1") + "</PLEntryMode>");
            ext.Append("<CVM>" + cvm + "</CVM>");
            ext.Append("<HostCode>00</HostCode><HostResp>APPROVAL</HostResp>");
            if (entry.Tip > 0)
                ext.Append("<TipAmount>" + entry.Tip + "</TipAmount>");
            if (credit || debit)
            {
                string tc = string.Concat(Enumerable.Range(0, 8).Select(i => Rng.Next(256).ToString("X2")));
                ext.Append("<AID>" + (credit ? "A0000000031010" : "A0000000980840") + "</AID><APPLAB>" + label + "</APPLAB><APPPN>" + label + "</APPPN>");
                ext.Append("<TC>" + tc + "</TC><TVR>0000008000</TVR><TSI>E800</TSI><ATC>" + (++_atc).ToString("X4") + "</ATC>");
            }
            return new PaymentResponse
            {
                ResultCode = "000000",
                ResultTxt = "OK",
                Message = "APPROVED",
                AuthCode = entry.Auth,
                ApprovedAmount = (entry.Amount + entry.Tip).ToString(),
                RefNum = refNum.ToString(),
                BogusAccountNum = "************" + (credit ? "1111" : debit ? "0119" : "6543"),
                CardType = cardType,
                Timestamp = Now(),
                HostCode = "00",
                HostResponse = "APPROVAL",
                SigFileName = sigFile,
                ExtData = ext.ToString(),
            };
        }

        internal BatchResponse Batch(BatchRequest q)
        {
            lock (Terminals)
            {
                if (q.TransType != 1)
                    return new BatchResponse { ResultCode = Refused, ResultTxt = "BATCH TYPE NOT SUPPORTED", Timestamp = Now() };
                var live = _batch.Where(e => !e.Voided && e.TransType != 4).ToList();
                Func<int, long> total = tender => live.Where(e => e.TenderType == tender).Sum(e => (e.TransType == 3 ? -1 : 1) * (e.Amount + e.Tip));
                var response = new BatchResponse
                {
                    ResultCode = "000000",
                    ResultTxt = "OK",
                    BatchNum = _batchNum.ToString(),
                    Timestamp = Now(),
                    CreditCount = live.Count(e => e.TenderType == 1).ToString(),
                    CreditAmount = total(1).ToString(),
                    DebitCount = live.Count(e => e.TenderType == 2).ToString(),
                    DebitAmount = total(2).ToString(),
                    CashCount = "0",
                    CashAmount = "0",
                    HostCode = "00",
                    HostResponse = "BATCH CLOSED",
                };
                _batch.Clear();
                _batchNum++;
                return response;
            }
        }

        internal ManageResponse Manage(ManageRequest q)
        {
            string button = Environment.GetEnvironmentVariable("POSLINK_DIALOG_BUTTON");
            if (string.IsNullOrEmpty(button))
                button = "1";
            bool shown = q.TransType == 4 && (button == "1" && !string.IsNullOrEmpty(q.Button1) || button == "2" && !string.IsNullOrEmpty(q.Button2));
            return new ManageResponse { ButtonNum = shown ? button : string.Empty };
        }

        /// <summary>Saves a signature stroke as points ("x,y^...^~") and as a grey-scale PNG; returns the file name, or null if it cannot be saved.</summary>
        static string SaveSignature(string folder, string name)
        {
            const int width = 160, height = 60;
            var pixels = Enumerable.Repeat((byte)255, width * height).ToArray();
            var points = new StringBuilder();
            double phase = Rng.NextDouble() * 6;
            int lastY = -1;
            for (int x = 10; x < width - 10; x++)
            {
                int y = (int)(height / 2 + 18 * Math.Sin(x / 9.0 + phase));
                for (int yy = lastY < 0 ? y : Math.Min(y, lastY); yy <= (lastY < 0 ? y : Math.Max(y, lastY)); yy++)
                    pixels[yy * width + x] = 0;
                lastY = y;
                if (x % 4 == 0)
                    points.Append(x + "," + y + "^");
            }
            try
            {
                File.WriteAllText(Path.Combine(folder, name), points + "~");
                File.WriteAllBytes(Path.Combine(folder, name + ".PNG"), Png(width, height, pixels));
                return name;
            }
            catch (Exception)
            {
                return null;
            }
        }

        static byte[] Png(int width, int height, byte[] pixels)
        {
            var raw = new MemoryStream();
            for (int y = 0; y < height; y++)
            {
                raw.WriteByte(0);
                raw.Write(pixels, y * width, width);
            }
            byte[] data = raw.ToArray();
            var zlib = new MemoryStream();
            zlib.WriteByte(0x78);
            zlib.WriteByte(0x01);
            for (int i = 0; i < data.Length; i += 65535)
            {
                int n = Math.Min(65535, data.Length - i);
                zlib.WriteByte((byte)(i + n >= data.Length ? 1 : 0));
                zlib.Write(new[] { (byte)n, (byte)(n >> 8), (byte)~n, (byte)(~n >> 8) }, 0, 4);
                zlib.Write(data, i, n);
            }
            uint a = 1, b = 0;
            foreach (byte x in data)
            {
                a = (a + x) % 65521;
                b = (b + a) % 65521;
            }
            WriteBE(zlib, (b << 16) | a);

            var png = new MemoryStream();
            png.Write(new byte[] { 137, 80, 78, 71, 13, 10, 26, 10 }, 0, 8);
            var header = new MemoryStream();
            WriteBE(header, (uint)width);
            WriteBE(header, (uint)height);
            header.Write(new byte[] { 8, 0, 0, 0, 0 }, 0, 5);
            Chunk(png, "IHDR", header.ToArray());
            Chunk(png, "IDAT", zlib.ToArray());
            Chunk(png, "IEND", new byte[0]);
            return png.ToArray();
        }

        static void Chunk(Stream png, string type, byte[] body)
        {
            WriteBE(png, (uint)body.Length);
            byte[] typeAndBody = Encoding.ASCII.GetBytes(type).Concat(body).ToArray();
            png.Write(typeAndBody, 0, typeAndBody.Length);
            uint crc = 0xFFFFFFFF;
            foreach (byte x in typeAndBody)
            {
                crc ^= x;
                for (int k = 0; k < 8; k++)
                    crc = (crc & 1) != 0 ? 0xEDB88320 ^ (crc >> 1) : crc >> 1;
            }
            WriteBE(png, ~crc);
        }

        static void WriteBE(Stream stream, uint value)
        {
            stream.Write(new[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value }, 0, 4);
        }
    }
}
