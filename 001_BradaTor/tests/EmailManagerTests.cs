/*
 * Sends one email through EmailManager.Sendemail to a local SMTP server and checks the logged
 * message text, plus the exception raised when the template file is missing.
 */
using System;
using System.IO;
using BradaTor;
using Xunit;

// Needs the SMTP server on localhost:25 that the test command starts, printing to RUN_DIR/smtp.log.
public class EmailManagerTests
{
    [Fact]
    public void SendemailReplacesEveryPlaceholderInTheBodySent()
    {
        // A fresh GUID makes the marker unique, so a match in the shared log can only come from
        // this run.
        string marker = Guid.NewGuid().ToString("N");
        EmailManager.Sendemail("to@localhost", "from@localhost", "BradaTor test", marker, "Template.txt");

        string received = File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("RUN_DIR"), "smtp.log"));
        // Template.txt must produce this sentence with two placeholders, so passing shows both
        // were replaced.
        Assert.Contains("First " + marker + " and second " + marker + ".", received);
    }

    [Fact]
    public void SendemailWithAMissingTemplateThrowsFileNotFound()
    {
        Assert.Throws<FileNotFoundException>(() =>
            EmailManager.Sendemail("to@localhost", "from@localhost", "BradaTor test", "x", "NoSuchTemplate.txt"));
    }
}
