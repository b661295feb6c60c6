/*
 * Checks that MessageClass parses an XML element into its attributes and child elements, with
 * typed getters that fall back to the caller's default. It also checks that VersionInfo reports
 * the build date of its assembly and formats "v1.0 (date)".
 */
using System;
using System.IO;
using Xunit;

namespace IxnoTix.Tests
{
    public class MessageAndVersionTests
    {
        [Fact]
        public void MessageGivesTypedElementsAndFallsBackToTheDefaults()
        {
            MessageClass msg = MessageClass.Parse(
                "<Scan Type=\"Dark\"><Count>12</Count><Gain>1.5</Gain><Open>true</Open><When>2020-05-06 07:08:09</When><Bad>x</Bad></Scan>");
            Assert.Equal("Dark", msg.GetAttributeValue("Type"));
            Assert.Null(msg.GetAttributeValue("Unit"));
            Assert.Equal("12", msg.GetElementValue("Count"));
            Assert.Null(msg.GetElementValue("None"));
            // "x" parses as no integer, float, bool or date, so each typed getter gives back its
            // default.
            Assert.Equal(12, msg.GetElementInteger("Count", -1));
            Assert.Equal(-1, msg.GetElementInteger("Bad", -1));
            Assert.Equal(1.5F, msg.GetElementFloat("Gain", 0));
            Assert.Equal(2F, msg.GetElementFloat("None", 2));
            Assert.True(msg.GetElementBool("Open", false));
            Assert.True(msg.GetElementBool("Bad", true));
            Assert.Equal(new DateTime(2020, 5, 6, 7, 8, 9), msg.GetElementDttm("When", DateTime.MinValue));
            Assert.Equal(DateTime.MinValue, msg.GetElementDttm("Bad", DateTime.MinValue));

            var typed = new MessageClass("Request", "Scan");
            // The two-argument constructor makes an empty element with the second argument as its
            // Type attribute.
            Assert.Equal("<Request Type=\"Scan\" />", typed.ToString());
        }

        [Fact]
        public void VersionCarriesTheBuildDateOfTheAssembly()
        {
            // The build date must fall within a day either side of the assembly file's last write
            // time.
            DateTime built = File.GetLastWriteTime(typeof(VersionInfo).Assembly.Location);
            Assert.InRange(VersionInfo.GetBuildDttm(), built.AddDays(-1), built.AddDays(1));
            Assert.Equal(1, VersionInfo.GetMajorRevision());
            Assert.Equal(0, VersionInfo.GetMinorRevision());
            string expected = "v1.0 (" + VersionInfo.GetBuildDttm().ToString("yyyy-MM-dd") + ")";
            Assert.Equal(expected, VersionInfo.GetVersion());
            Assert.Equal(expected, new VersionInfo().ToString());
            // RadomaClass.GetVersion is the same string with a leading space.
            Assert.Equal(" " + expected, RadomaClass.GetVersion());
        }
    }
}
