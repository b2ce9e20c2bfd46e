/*
 * Streams an RSS 2.0 feed of up to thirty blog entries as UTF-8 XML straight into the HTTP
 * response. Page_Load writes channel metadata from app settings, reads rows through the
 * DotblogWData reader to emit one item per row, then closes the document and ends the response.
 */
using System.Data;
using System.Web;
using System.Web.UI;
using System.Xml;

public class DotblogRSS : System.Web.UI.Page
{
    private void Page_Load()
    {
        XmlTextWriter rssWriter;
        DotblogWebData.DotblogWData myConnection = new DotblogWebData.DotblogWData();

        // Clearing first keeps buffered page output from appearing ahead of the XML declaration.
        Response.Clear();

        Response.ContentType = "text/xml";

        rssWriter = new XmlTextWriter(Response.OutputStream, System.Text.Encoding.UTF8);

        rssWriter.WriteStartDocument();

        rssWriter.WriteStartElement("rss"); //the root element

        rssWriter.WriteAttributeString("version", "2.0");

        rssWriter.WriteStartElement("channel");

        rssWriter.WriteElementString("title", System.Configuration.ConfigurationSettings.AppSettings["BlogName"]);

        rssWriter.WriteElementString("link", System.Configuration.ConfigurationSettings.AppSettings["BlogURL"]);

        rssWriter.WriteElementString("description", "The Latest Blog Entries from " + System.Configuration.ConfigurationSettings.AppSettings["BlogName"]);

        //start a query
        myConnection.SQLString = "SELECT TOP 30 * from vwBlogOutput";
        myConnection.OpenBasicReader();

        try
        {
            while (myConnection.dtrWD.Read())
            {
                string rssDescription;

                // Columns are read by position: 0 entry id, 1 description, 2 title, 4 publish
                // date, 5 author.
                string rssTitle = myConnection.dtrWD.GetString(2);
                rssDescription = myConnection.dtrWD.GetString(1);

                rssWriter.WriteStartElement("item"); //each item

                rssWriter.WriteElementString("title", rssTitle);

                rssWriter.WriteElementString("author", "(" + myConnection.dtrWD.GetString(5) + ")");

                rssWriter.WriteElementString("description", rssDescription);

                // BlogURL must end with a slash, since entry 42 yields BlogURL +
                // "details.aspx?entry=42".
                rssWriter.WriteElementString("link", System.Configuration.ConfigurationSettings.AppSettings["BlogURL"] + "details.aspx?entry=" + myConnection.dtrWD.GetInt32(0).ToString());

                // The "R" format gives the RFC 1123 form, such as "Mon, 15 Jun 2009 20:45:30 GMT".
                rssWriter.WriteElementString("pubDate", myConnection.dtrWD.GetDateTime(4).ToString("R"));

                rssWriter.WriteEndElement(); //close the item element
            }
        }
        finally
        {
            //close the database connection
            myConnection.CloseBasicReader();
        }

        rssWriter.WriteEndElement(); //close the channel element

        rssWriter.WriteEndElement(); //close the root element

        rssWriter.WriteEndDocument();

        rssWriter.Flush();

        rssWriter.Close();

        // Ending here stops further page processing after the closed document.
        Response.End();
    }
}
