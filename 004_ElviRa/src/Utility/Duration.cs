/*
 * Holds only the Unit enum: days, weeks or months.
 */
namespace ElviRa {
	public static class Duration {
		public enum Unit {
			Days,
			Weeks,
			Months
		}
	}
}
