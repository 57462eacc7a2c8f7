// Stand-in part: the open batch of a stand-in terminal (approved sales, refunds and voids), used by void and settlement.
using System;
using System.Collections.Generic;
using System.Linq;

namespace WsTerminal
{
    internal class Txn
    {
        public string Type;
        public string Ref;
        public string Auth;
        public long Amount;
        public bool Voided;
    }

    internal class Journal
    {
        private readonly object _lock = new object();
        private readonly List<Txn> _open = new List<Txn>();
        private readonly Random _random = new Random();
        private int _seq;

        public int BatchNo { get; private set; } = 1;

        /// <summary>A retrieval-reference-like number: yyMMdd + a 6-digit sequence.</summary>
        public string NextRef()
        {
            lock (_lock) return DateTime.Now.ToString("yyMMdd") + (++_seq).ToString("D6");
        }

        public string NewAuthCode()
        {
            lock (_lock) return _random.Next(100000, 1000000).ToString();
        }

        public void Add(Txn txn)
        {
            lock (_lock) _open.Add(txn);
        }

        /// <summary>An approved sale or refund of the open batch that is not voided yet; null when there is none.</summary>
        public Txn FindVoidable(string reference)
        {
            lock (_lock) return _open.FirstOrDefault(t => t.Ref == reference && !t.Voided && (t.Type == "sale" || t.Type == "refund"));
        }

        public void MarkVoided(Txn txn)
        {
            lock (_lock) txn.Voided = true;
        }

        /// <summary>Closes the batch: returns its count and net amount (sales less refunds, voided ones left out) and opens the next.</summary>
        public Tuple<int, long, int> Settle()
        {
            lock (_lock)
            {
                var live = _open.Where(t => !t.Voided && (t.Type == "sale" || t.Type == "refund")).ToList();
                var net = live.Sum(t => t.Type == "sale" ? t.Amount : -t.Amount);
                var closed = BatchNo;
                _open.Clear();
                BatchNo++;
                return Tuple.Create(live.Count, net, closed);
            }
        }
    }
}
