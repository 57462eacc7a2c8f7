/*
 * A plain list of Item objects that Transaction fills as it parses its items.
 */
namespace ca.renvolia.POS.ThirdPartyPOS
{
  using System.Collections.Generic;
  using System.Web;

  internal class Items : List<Item>
  {
  }
}
