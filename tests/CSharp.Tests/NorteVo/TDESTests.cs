using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using NorteVo;
using Xunit;

namespace CSharp.Tests.NorteVoTests
{
    public class TDESTests
    {
        [Fact]
        public void EncryptedTextDecryptsBack()
        {
            string plain = "Pa55 wörd £€ ¿?";
            string enc = TDES.EncryptString(plain);

            Assert.NotEqual(plain, enc);
            Assert.Equal(plain, TDES.DecryptString(enc));
            Assert.Equal("", TDES.DecryptString(TDES.EncryptString("")));
        }

        [Theory]
        [InlineData(null)]
        [InlineData("")]
        [InlineData("not base64 !")]
        [InlineData("QUJD")]
        public void ValueNotMadeWithTheKeyGivesEmptyText(string pValue)
        {
            Assert.Equal("", TDES.DecryptString(pValue));
        }

        [Fact]
        public void TamperedValueGivesEmptyText()
        {
            char[] enc = TDES.EncryptString("smtp.example.org").ToCharArray();
            enc[enc.Length - 4] = enc[enc.Length - 4] == 'A' ? 'B' : 'A';

            Assert.Equal("", TDES.DecryptString(new string(enc)));
        }

        // The batch's hidden SMTP strings were made with another key: they must give "" and not stop the run.
        [Fact]
        public void BatchModuleConstantsGiveEmptyText()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (dir != null && !Directory.Exists(Path.Combine(dir, "InsightBatchProcess"))) dir = Path.GetDirectoryName(dir);
            Assert.NotNull(dir);
            string source = File.ReadAllText(Path.Combine(dir, "InsightBatchProcess", "src", "InsightBatch.vb"));
            string[] values = Regex.Matches(source, "Private [psu] As String = \"([^\"]+)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToArray();

            Assert.Equal(3, values.Length);
            Assert.All(values, v => Assert.True(TDES.DecryptString(v) == "", "a batch constant decrypted to text"));
        }
    }
}
