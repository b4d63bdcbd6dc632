/*
 * Wraps the outcome of a command in one of three states. Succeeded gives Success true with a
 * result. Failed gives Success false, an exception and an empty-string result. AssetNotFound
 * leaves every property null.
 */
using System;

namespace ElviRa.AssetRepository.Helpers
{
    public class CommandResult
    {
        private CommandResult(object result, Exception exception, bool? success)
        {
            Result = result;
            Exception = exception;
            Success = success;
        }

        private CommandResult()
        {
        }

        public object Result { get; set; }

        public bool? Success { get; set; }

        public Exception Exception { get; set; }

        public static CommandResult Succeeded(object result)
        {
            return new CommandResult(result, null, true);
        }

        public static CommandResult AssetNotFound()
        {
            // Success stays null here, which is how not-found is told apart from both success and
            // failure.
            return new CommandResult();
        }

        public static CommandResult Failed(Exception exception)
        {
            return new CommandResult(string.Empty, exception, false);
        }
    }
}
