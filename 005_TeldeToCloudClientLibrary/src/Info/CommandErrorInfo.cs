/*
 * Captures an exception's type name, message and full ToString text as plain strings so an error
 * can be carried as data.
 */
namespace TeldeTo.Cloud.ClientLibrary.Info
{
  using System;

  // Used to marshal an error.

  internal class CommandErrorInfo
  {
    public String ErrorName { get; set; }
    public String ErrorMessage { get; set; }
    public String ErrorFull { get; set; }

    public CommandErrorInfo()
    {

    }

    /// <summary>
    /// ErrorFull is Exception.ToString(), which includes the stack trace and any inner exceptions.
    /// </summary>
    public CommandErrorInfo(Exception error)
    {
      this.ErrorName = error.GetType().Name;
      this.ErrorMessage = error.Message;
      this.ErrorFull = error.ToString();
    }
  }
}
