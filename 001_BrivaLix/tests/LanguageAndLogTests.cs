/*
 * Checks two things. A language file chosen in the settings file replaces only the texts it names,
 * and the file log writer, given a folder in code-base URI form, appends one formatted line for
 * each message.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace BrivaLix.Tests
{
    public class LanguageAndLogTests : ProgramTest
    {
        [Fact]
        public void LanguageNamedInSettingsReplacesEnglishTexts()
        {
            // The German entry gives new values for the exit button and the location caption only,
            // so every other text should keep its English default.
            File.WriteAllText("BrivaLixLng.xml",
                "<languages><language shortcut=\"de\" name=\"German\" localName=\"Deutsch\">" +
                "<add key=\"exitbutton\" value=\"Ende\" /><add key=\"MyLocation\" value=\"Ihr Standort\" />" +
                "</language></languages>");
            File.WriteAllText(Options.FilePath, "Language=de\n");
            LoadProgram();
            Assert.Equal("Ende", Program.ExitButtonText);
            // The options button has no key in the file, so it keeps the default English text.
            Assert.Equal("Options", Program.OptionsButtonText);

            OpenWindow();
            Assert.Equal(new[] { "Options", "Ende" }, Controls(Shown).OfType<ImageButton>().Select(b => b.Text));
            // Nothing in the settings file gives a location, so the caption is followed by the
            // coordinates 0, 0.
            Assert.Contains("Ihr Standort:\n0°0'N 0°0'E", Texts(Shown));
        }

        [Fact]
        public void FileWriterAppendsMessagesInFolderGivenAsCodeBase()
        {
            string folder = Path.Combine(Path.GetTempPath(), "brivalix-log");
            Directory.CreateDirectory(folder);
            File.Delete(Path.Combine(folder, FileMessageLogWriter.FileName));
            // TrimStart stops a rooted temp path from making four slashes after "file:". The
            // writer must still find the plain folder from this URI-style directory.
            FileMessageLogWriter writer = new FileMessageLogWriter(Path.GetDirectoryName("file:///" + folder.TrimStart('/') + "/BrivaLix.exe"));
            writer.WriteMessage(LogMessageType.Warning, new DateTime(2026, 1, 2, 3, 4, 5), "first");
            writer.WriteMessage(LogMessageType.Info, new DateTime(2026, 1, 2, 3, 4, 6), "second");
            writer.Close();
            // Each line is the timestamp, the type name and the message, separated by spaces, in
            // the order the messages were written.
            Assert.Equal(new[] { "2026-01-02 03:04:05 Warning first", "2026-01-02 03:04:06 Info second" },
                File.ReadAllLines(Path.Combine(folder, FileMessageLogWriter.FileName)));
        }
    }
}
