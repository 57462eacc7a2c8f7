/*
 * Lists card providers; an unset ServiceProvider property holds UNDEFINED, value 0.
 */
namespace ca.renvolia.platforms.promo
{
	public enum SERVICEPROVIDERS
	{
		UNDEFINED = 0,
		RENVOLIA = 1,
		GIVEX = 2,
		DATACANDY = 3
	}
}
