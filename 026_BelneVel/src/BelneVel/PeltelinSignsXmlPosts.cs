/*
 * Turns the shared settings document into lists of post definitions and post defaults. GetPostDefs
 * reads each PayItem element at the end of a fixed element path. It copies the PayItem's
 * attributes and the name attribute of its four nearest ancestors. GetPostDefaults reads each
 * DefaultProperties/Post element. Both read PeltelinSignsXmlDocument.Doc, so Init must have run
 * first, and both return an empty list when Doc is null.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace BelneVel
{
    public static class PeltelinSignsXmlPosts
    {
        /// <summary>
        /// Read on every access, so a document that a later Init assigns is picked up here.
        /// </summary>
        private static XmlDocument Doc => PeltelinSignsXmlDocument.Doc;

        /// <summary>
        /// A PayItem that lacks a required attribute yields null from the indexer, so .Value throws
        /// inside the try. The method then returns null rather than the list built so far.
        /// </summary>
        public static List<PostDef> GetPostDefs()
        {
            try
            {
                List<PostDef> postDefs = new List<PostDef>();

                if (Doc == null)
                {
                    LoggerUtility.Log($"GetPostDefs Failed because Doc is null. Should not have reach this point. Is {Program.PeltelinSignsXmlName} valid?");
                    return postDefs;
                }

                // The path is relative and is evaluated from the document node, so
                // ApplicationSettings must be the root element.
                var nodes = Doc.SelectNodes("ApplicationSettings/SignPosts/Options/InstallationMethod/Mounting/State/SignType/PayItem");
                foreach (XmlNode node in nodes)
                {
                    int i = 0;
                    PostDef postDef = new PostDef();

                    postDef.PayItem = node.Attributes["name"].Value;
                    postDef.PayName = node.Attributes["pay_name"].Value;
                    postDef.Option = node.Attributes["option"].Value;
                    postDef.BlockName = node.Attributes["block_name"].Value;

                    // A missing attribute throws, but a value that is present and not numeric,
                    // such as "12.5" or "", becomes 0.
                    postDef.AreaMin = int.TryParse(node.Attributes["area_min"].Value, out i) ? i : 0;
                    postDef.AreaMax = int.TryParse(node.Attributes["area_max"].Value, out i) ? i : 0;
                    postDef.WidthMin = int.TryParse(node.Attributes["width_min"].Value, out i) ? i : 0;
                    postDef.WidthMax = int.TryParse(node.Attributes["width_max"].Value, out i) ? i : 0;

                    postDef.AreaMinType = node.Attributes["area_min_type"].Value;
                    postDef.AreaMaxType = node.Attributes["area_max_type"].Value;
                    postDef.WidthMinType = node.Attributes["width_min_type"].Value;
                    postDef.WidthMaxType = node.Attributes["width_max_type"].Value;
                    postDef.LengthCode = node.Attributes["length_code"].Value;
                    postDef.AreaCode = node.Attributes["area_code"].Value;

                    // Walks up one level per step, from PayItem to SignType, State, Mounting and
                    // then InstallationMethod; the Options level above that is not read.
                    XmlNode parentNode = node.ParentNode;
                    postDef.SignType = parentNode.Attributes["name"].Value;

                    parentNode = parentNode.ParentNode;
                    postDef.State = parentNode.Attributes["name"].Value;

                    parentNode = parentNode.ParentNode;
                    postDef.Mounting = parentNode.Attributes["name"].Value;

                    parentNode = parentNode.ParentNode;
                    postDef.Installation = parentNode.Attributes["name"].Value;

                    postDefs.Add(postDef);
                }
                return postDefs;
            }
            catch (Exception ex) { Console.WriteLine($"PeltelinSignsXmlPosts - GetPostDefs: {ex.Message}"); }
            return null;
        }

        /// <summary>
        /// An exception partway through keeps the defaults already read in the returned list, and
        /// the error goes to the log, not the console.
        /// </summary>
        public static List<PostDefaults> GetPostDefaults
        {
            get
            {
                List<PostDefaults> postDefsList = new List<PostDefaults>();

                if (Doc == null)
                {
                    LoggerUtility.Log($"GetPostDefaults Failed because Doc is null. Should not have reach this point. Is {Program.PeltelinSignsXmlName} valid?");
                    return postDefsList;
                }

                try
                {
                    // Each Post element needs all seven attributes; the first missing one throws
                    // and stops the loop.
                    var nodes = Doc.SelectNodes("ApplicationSettings/DefaultProperties/Post");

                    foreach (XmlNode node in nodes)
                    {
                        PostDefaults def = new PostDefaults();

                        def.installation = node.Attributes["installation"].Value;
                        def.mounting = node.Attributes["mounting"].Value;
                        def.state = node.Attributes["state"].Value;
                        def.signtype = node.Attributes["signtype"].Value;
                        def.option = node.Attributes["option"].Value;
                        def.payitemname = node.Attributes["payitemname"].Value;
                        def.payitemdesc = node.Attributes["payitemdesc"].Value;

                        postDefsList.Add(def);
                    }
                }
                catch (Exception ex) { LoggerUtility.LogEx(ex); }

                return postDefsList;
            }
        }

    }
}
