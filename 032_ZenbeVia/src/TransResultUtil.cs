/*
 * Pulls a numeric result code out of a property's name by taking the three characters after its
 * first underscore. Callers pass a lambda that selects the property, such as () => x.Some_123, so
 * no property value is ever read.
 */
namespace ZenbeVia
{
    using System;
    using System.Linq.Expressions;

    public static class TransResultUtil
    {
        public static string GetTransResultCode<TransResultMessages>(Expression<Func<TransResultMessages>> property)
        {
            MemberExpression body = (property.Body) as MemberExpression;
            try
            {

                if (body != null && body.Member.Name.Contains("_"))
                {
                    int result = 0;
                    // Only the three characters right after the first underscore are parsed, and
                    // the number is returned without leading zeros: a member named "Msg_042Text"
                    // yields "042", which parses to 42 and returns "42".
                    if (int.TryParse(body.Member.Name.Substring(body.Member.Name.IndexOf("_") + 1, 3), out result))
                    {
                        return result.ToString();
                    }
                    else throw new FormatException(string.Format("Unable to get ResultCode from property {0}", body.Member.Name));
                }
                else throw new FormatException(string.Format("Unable to get ResultCode from property {0}", body.Member.Name));
            }
            catch (Exception)
            {
                // A failed parse, a name with fewer than three characters after its underscore, or
                // either explicit throw above all end here and leave the method as a
                // FormatException with the same message.
                throw new FormatException(string.Format("Unable to get ResultCode from property {0}", body.Member.Name));
            }
        }
    }
}
