/*
 * A list of Transaction objects that PixelResponse fills, one entry per child of its Transactions
 * element.
 */
namespace ca.renvolia.POS.ThirdPartyPOS
{
  using System.Collections.Generic;

  /// <summary>
  ///   Collection of Transaction
  /// </summary>
  internal class Transactions : List<Transaction>
  {
    #region constants

    internal const string __XMLROOTNODENAME = "Transactions";

    #endregion
  }
}
