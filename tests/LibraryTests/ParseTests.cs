/*
 * Feeds hand-written notification and tag-list strings to the parsing helpers and checks the
 * counts and fields they return. Both the line-based text form and the XML form are covered, and
 * so is malformed input, which gives zero, a null result or an exception depending on where it
 * breaks.
 */
using System;
using nsVeldeRel;
using Xunit;

public class ParseTests
{
    [Fact]
    public void TextNotificationGivesHeaderAndTags()
    {
        // Header lines start with '#' and each tag line is comma-separated key:value pairs, with
        // any key allowed to be absent; the block ends with CR LF and a NUL.
        string s = "#Alien Reader Notification Message\r\n#ReaderName: Dock1\r\n#IPAddress: 127.0.0.1\r\n#Time: 2026/12/15 10:20:30\r\n" +
                   "Tag:1111 2222, Disc:2026/12/15 10:20:29, Count:3, Ant:0\r\nTag:3333 4444, Count:1, Ant:1\r\n\0";
        NotifyInfo ni;
        Assert.Equal(2, AlienUtils.ParseNotification(s, out ni));
        Assert.Equal("Dock1", ni.ReaderName);
        // Only the time of day is compared: Substring(11) skips the ten-character date and the
        // space after it.
        Assert.Equal("10:20:30", ni.Time.Substring(11));
        Assert.Equal("3333 4444", ni.TagList[1].TagID);
        Assert.Equal(3, ni.TagList[0].ReadCount);
    }

    [Fact]
    public void XmlNotificationAfterTitleLine()
    {
        // The title line comes first and the XML body follows it; the empty DiscoveryTime element
        // and the tag lacking Antenna must still parse, giving a count of 2.
        string s = "#Alien Reader Notification\r\n<VeldeRel-Reader-Notification><ReaderName>Dock2</ReaderName><IPAddress>127.0.0.1</IPAddress>" +
                   "<VeldeRel-Tag-List><Tag><TagID>AAAA</TagID><Antenna>1</Antenna><DiscoveryTime/></Tag><Tag><TagID>BBBB</TagID><ReadCount>4</ReadCount></Tag></VeldeRel-Tag-List>" +
                   "</VeldeRel-Reader-Notification>\r\n\0";
        NotifyInfo ni;
        Assert.Equal(2, AlienUtils.ParseNotification(s, out ni));
        Assert.Equal("Dock2", ni.ReaderName);
        Assert.Equal(1, ni.TagList[0].Antenna);
        Assert.Equal(4, ni.TagList[1].ReadCount);
    }

    [Fact]
    public void TagListsInTextAndXml()
    {
        TagInfo[] tags;
        // The returned count is the number of tags, and each Count value becomes that tag's
        // ReadCount.
        Assert.Equal(2, AlienUtils.ParseTagList("Tag:A1, Ant:0, Count:2\r\nTag:B2, Ant:1, Count:5\r\n", out tags));
        Assert.Equal("B2", tags[1].TagID);
        Assert.Equal(5, tags[1].ReadCount);
        Assert.Equal(2, AlienUtils.ParseTagList("<Alien-RFID-Tag-List><Alien-RFID-Tag><TagID>C3</TagID><Antenna>1</Antenna><TagData></TagData></Alien-RFID-Tag>" +
                                               "<Alien-RFID-Tag><TagID>D4</TagID><Antenna>0</Antenna></Alien-RFID-Tag></Alien-RFID-Tag-List>", out tags));
        Assert.Equal("C3", tags[0].TagID);
        Assert.Equal(1, tags[0].Antenna);
    }

    [Fact]
    public void MalformedInputIsRejected()
    {
        TagInfo[] tags;
        NotifyInfo ni;
        // A first line that is not a tag line makes the whole list count as none, with tags null;
        // a non-numeric Count throws FormatException; an unclosed element throws a plain Exception
        // whose message names ParseXMLTagList.
        Assert.Equal(0, AlienUtils.ParseTagList("Busy\r\nTag:A1, Ant:0\r\n", out tags));
        Assert.Null(tags);
        Assert.Throws<FormatException>(() => AlienUtils.ParseTagList("Tag:A1, Count:many\r\n", out tags));
        Assert.Contains("ParseXMLTagList", Assert.Throws<Exception>(() => AlienUtils.ParseTagList("<List><Tag><TagID>A</TagID></List>", out tags)).Message);
        // A header with no tag lines, or an empty notification element, gives zero and no tag
        // list, while XML cut off mid-tag throws an XmlException.
        Assert.Equal(0, AlienUtils.ParseNotification("#Alien\r\n#ReaderName: X\r\n\0", out ni));
        Assert.Null(ni.TagList);
        Assert.Equal(0, AlienUtils.ParseNotification("<VeldeRel-Reader-Notification/>", out ni));
        Assert.ThrowsAny<System.Xml.XmlException>(() => AlienUtils.ParseNotification("<VeldeRel-Notify><ReaderName>X</Reader", out ni));
    }
}
