// Stand-in for the AjaxControlToolkit, which no package registry serves here. It holds only what the web
// pages (004, 007, 013) use: TabContainer renders its TabPanels as a tab strip (HeaderText, Visible) and
// shows the panel of ActiveTabIndex, which a click on a header changes in the browser and a postback
// brings back; the extenders are plain controls that render nothing.
// Markup: <ajaxToolkit:TabContainer ID="Tabs" runat="server"><ajaxToolkit:TabPanel ID="T1" runat="server"
// HeaderText="..."><ContentTemplate>controls</ContentTemplate></ajaxToolkit:TabPanel></ajaxToolkit:TabContainer>
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace AjaxControlToolkit
{
    [ParseChildren(false), PersistChildren(true)]
    public class TabContainer : WebControl, IPostBackDataHandler
    {
        public int ActiveTabIndex
        {
            get { return (int)(ViewState["ActiveTabIndex"] ?? 0); }
            set { ViewState["ActiveTabIndex"] = value; }
        }

        private List<TabPanel> Panels()
        {
            var panels = new List<TabPanel>();
            foreach (Control c in Controls)
                if (c is TabPanel p) panels.Add(p);
            return panels;
        }

        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            Page?.RegisterRequiresPostBack(this);
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            if (int.TryParse(postCollection[postDataKey], out int index)) ActiveTabIndex = index;
            return false;
        }

        public void RaisePostDataChangedEvent() { }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Div;

        protected override void RenderContents(HtmlTextWriter writer)
        {
            List<TabPanel> panels = Panels();
            int active = ActiveTabIndex;
            if (active < 0 || active >= panels.Count || !panels[active].Visible)
                active = panels.FindIndex(p => p.Visible);
            string id = ClientID;
            writer.Write("<input type=\"hidden\" id=\"" + id + "_ActiveTabIndex\" name=\"" + UniqueID + "\" value=\"" + active + "\" />");
            writer.Write("<div class=\"ajax__tab_header\">");
            for (int i = 0; i < panels.Count; i++)
            {
                if (!panels[i].Visible) continue;
                writer.Write("<span id=\"" + panels[i].ClientID + "_tab\" class=\"ajax__tab_tab" + (i == active ? " ajax__tab_active" : "") +
                    "\" style=\"display:inline-block;padding:2px 8px;margin-right:2px;border:1px solid #999;cursor:pointer;" +
                    (i == active ? "background:#fff;font-weight:bold" : "background:#ddd") + "\" onclick=\"" +
                    "var c=document.getElementById('" + id + "');var t=c.querySelectorAll(':scope>.ajax__tab_body>.ajax__tab_panel');" +
                    "for(var k=0;k<t.length;k++){t[k].style.display=(t[k].getAttribute('data-index')=='" + i + "')?'block':'none';}" +
                    "document.getElementById('" + id + "_ActiveTabIndex').value='" + i + "';\">");
                writer.Write(HttpUtility.HtmlEncode(panels[i].HeaderText));
                writer.Write("</span>");
            }
            writer.Write("</div><div class=\"ajax__tab_body\" style=\"border:1px solid #999;padding:4px\">");
            for (int i = 0; i < panels.Count; i++)
            {
                panels[i].Index = i;
                panels[i].Active = i == active;
                panels[i].RenderControl(writer);
            }
            writer.Write("</div>");
        }
    }

    [ParseChildren(true), PersistChildren(false)]
    public class TabPanel : WebControl
    {
        internal int Index;
        internal bool Active;

        public string HeaderText
        {
            get { return (string)ViewState["HeaderText"] ?? ""; }
            set { ViewState["HeaderText"] = value; }
        }

        [Browsable(false), PersistenceMode(PersistenceMode.InnerProperty), TemplateInstance(TemplateInstance.Single)]
        public ITemplate ContentTemplate { get; set; }

        protected override void OnInit(System.EventArgs e)
        {
            base.OnInit(e);
            if (ContentTemplate != null) ContentTemplate.InstantiateIn(this);
        }

        protected override HtmlTextWriterTag TagKey => HtmlTextWriterTag.Div;

        protected override void AddAttributesToRender(HtmlTextWriter writer)
        {
            base.AddAttributesToRender(writer);
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "ajax__tab_panel");
            writer.AddAttribute("data-index", Index.ToString());
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, Active ? "block" : "none");
        }
    }

    // Plain controls: the pages declare them beside a TextBox; they render nothing.
    public class FilteredTextBoxExtender : Control
    {
        public string TargetControlID { get; set; }
    }

    public class CalendarExtender : Control
    {
        public string TargetControlID { get; set; }
    }
}
