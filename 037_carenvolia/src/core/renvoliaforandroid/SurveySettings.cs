/*
 * Serializable survey options: an on/off switch, an icon style and four category slots. The
 * allowed category names, category indexes and icon style numbers are kept as static fields shared
 * by all instances.
 */
using System;

namespace ca.renvolia.core.renvoliaforandroid
{
	[Serializable]
	public class SurveySettings
	{
		public SurveySettings()
		{
		}

		public Boolean surveysEnabled = false;

		#region Survey Categories
		/// <summary>
		/// Static, so shared by all instances rather than stored with each one.
		/// </summary>
		public static String SURVEY_TYPE_NONE = "NONE";
		public static String SURVEY_TYPE_FOOD = "FOOD";
		public static String SURVEY_TYPE_SERVICE = "SERVICE";
		public static String SURVEY_TYPE_CLEANLINESS = "CLEANLINESS";
		public static String SURVEY_TYPE_EXPERIENCE = "EXPERIENCE";
		#endregion

		#region Survey Categories' Indexes
		public static Int32 SURVEY_TYPE_FOOD_INDEX = 1;
		public static Int32 SURVEY_TYPE_SERVICE_INDEX = 2;
		public static Int32 SURVEY_TYPE_CLEANLINESS_INDEX = 3;
		public static Int32 SURVEY_TYPE_EXPERIENCE_INDEX = 4;
		#endregion

		#region Survey Icon Type (0-3)
		public static Int32 SURVEY_TYPE_STARS = 0;
		public static Int32 SURVEY_TYPE_EMOJIS = 1;
		public static Int32 SURVEY_TYPE_NUMBERS = 2;
		public static Int32 SURVEY_TYPE_SLICES = 3;
		#endregion

		// 0 - STARS
		// 1 - EMOJIS
		// 2 - NUMBERS
		// 3 - SLICES
		public Int32 SurveyIconStyle = SURVEY_TYPE_STARS;
		/// <summary>
		/// Each slot holds one of the category names above and starts as NONE.
		/// </summary>
		public String SurveyType1 = SURVEY_TYPE_NONE;
		public String SurveyType2 = SURVEY_TYPE_NONE;
		public String SurveyType3 = SURVEY_TYPE_NONE;
		public String SurveyType4 = SURVEY_TYPE_NONE;

	}
}
