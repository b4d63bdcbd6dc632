/*
 * Converts a count to bytes: 3.megabytes() is 3 × 1024 × 1024 = 3145728.
 */
namespace ElviRa.Extensions {
    public static class FileSizeExtensions {
        public static int megabytes(this int multiplier) {
            return multiplier * 1024 * 1024;
        }

        public static int kilobytes(this int multiplier)
        {
            return multiplier * 1024;
        }
    }

}
