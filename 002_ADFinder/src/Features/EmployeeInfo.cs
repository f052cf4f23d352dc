/*
 * Builds per-employee photo or web-page addresses from URL templates kept in the application
 * registry settings, then shows the result. A template marks placeholders with $* and *$.
 * ComposeEmployeeUrl splits the template on those markers, and ParseElement turns each
 * <Column[...]> piece into a value from the given row dictionary of column names to values,
 * optionally cut with Range or changed with Replace. ShowInfo composes the address and, depending
 * on the URL type and browse method passed in, loads it into a PhotoForm with the row's name and
 * phone numbers, starts it as a process, or opens it in a browser window. The photo form, the
 * browser form, the process and its start info are static and reused across calls.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;
using System.ComponentModel;
using System.Drawing;
using System.Web;
using System.Drawing.Drawing2D;

namespace ADFinder.Features
{
    /// <summary>
    /// All members are static, so the templates, forms and process below are shared by every
    /// caller.
    /// </summary>
    class EmployeeInfo
    {
        public enum EmpUrl
        {
            EmpPhotoUrl,
            EmpSiteUrl
        }

        /// <summary>
        /// Default template: the application folder's UserPhotos subfolder, then the row's CoreID
        /// value, then .jpg. ComposeEmployeeUrl reloads this field from the registry before each
        /// use, so this default is seen only through EmpPhotoUrl until the first load.
        /// </summary>
        static string m_EmpPhotoUrl = AppDomain.CurrentDomain.BaseDirectory + @"UserPhotos\$*<CoreID>*$.jpg";
        static string m_EmpSiteUrl = string.Empty;

        public enum SiteBrowseMethod
        {
            ProccesStart,
            WebBrowser,
            None
        }
        /// <summary>
        /// Maps the stored registry number to a method, and any number other than 0, 1 or 2 reads
        /// as ProccesStart. ShowInfo takes its method as a parameter and does not read this
        /// property itself.
        /// </summary>
        public static SiteBrowseMethod siteBrowseMethod
        {
            get
            {
                switch (AppReg.Instance.EmployeeSiteBrowseMethod)
                {
                    case 0:
                        return SiteBrowseMethod.ProccesStart;
                    case 1:
                        return SiteBrowseMethod.WebBrowser;
                    case 2:
                        return SiteBrowseMethod.None;
                    default:
                        return SiteBrowseMethod.ProccesStart;
                }
            }
            set
            {
                // Stored as the number the getter reads back: 0, 1 or 2.
                AppReg.Instance.EmployeeSiteBrowseMethod = (int)value;
            }
        }

        /// <summary>
        /// Shared by every ProccesStart call in ShowInfo; each call overwrites the file name and
        /// starts the same Process object again.
        /// </summary>
        static ProcessStartInfo psi = new ProcessStartInfo();
        static Process process = new Process();
        /// <summary>
        /// Created on the first ShowInfo call with that call's parent form and kept afterwards;
        /// HidePhoto only hides it.
        /// </summary>
        static PhotoForm m_photoForm = null;
        /// <summary>
        /// Holds the open browser window, if any; webBrwoserForm_Closing sets it back to null when
        /// that window closes.
        /// </summary>
        static Form WebBrwoserForm = null;


        public static string EmpPhotoUrl
        {
            get
            {
                return m_EmpPhotoUrl;
            }
            set
            {
                m_EmpPhotoUrl = value;
            }
        }
        public static string EmpSiteUrl
        {
            get
            {
                return m_EmpSiteUrl;
            }
            set
            {
                m_EmpSiteUrl = value;
            }
        }

        /// <summary>
        /// Overwrites the in-memory template with the stored one. ComposeEmployeeUrl calls these
        /// loaders on every compose, so a value set only through the setters is replaced.
        /// </summary>
        public static void EmpPhotoUrl_LoadFromRegistry(){
            m_EmpPhotoUrl = AppReg.Instance.EmployeePhotoUrl;
        }
        public static void EmpSiteUrl_LoadFromRegistry()
        {
            m_EmpSiteUrl = AppReg.Instance.EmployeeSiteUrl;
        }
        /// <summary>
        /// Both save methods update the in-memory template and the registry, so the next compose
        /// uses the new value.
        /// </summary>
        public static void EmpPhotoUrl_SaveInRegistry(string url)
        {
            AppLogger.LogMsgInfo3("EmployeeInfo.cs::EmpPhotoUrl_SaveInRegistry:[from 'Notes'='Info'] " + url);
            m_EmpPhotoUrl = url;
            AppReg.Instance.EmployeePhotoUrl = url;
        }

        public static void EmpSiteUrl_SaveInRegistry(string url)
        {
            AppLogger.LogMsgInfo3("EmployeeInfo.cs::EmpSiteUrl_SaveInRegistry:[from 'office'] " + url);
            m_EmpSiteUrl = url;
            AppReg.Instance.EmployeeSiteUrl = url;
        }



        public static string ComposeEmployeeUrl(EmpUrl empUrlType, Dictionary<string, string> dgvRowColNameValuesList)
        {
            string url = string.Empty;
            
            // For a photo, an empty stored template means there is no photo address, so the call
            // returns empty before any parsing. For a site, an empty template yields no pieces and
            // so also composes to empty.
            if(empUrlType == EmpUrl.EmpPhotoUrl){
                EmpPhotoUrl_LoadFromRegistry();
                url = m_EmpPhotoUrl;
                if (url.Length == 0)
                {
                    return string.Empty;
                }
            }
            else if (empUrlType == EmpUrl.EmpSiteUrl)
            {
                EmpSiteUrl_LoadFromRegistry();
                url = m_EmpSiteUrl;
            }
            else
            {
                // Reached only for a value outside the enum, which returns empty.
                return url;
            }

            string[] placeholderMarkers = { "$*", "*$" };
            // Trim affects only the ends of the whole template, and empty pieces are dropped, so
            // el[0] below is always readable. Example: base + UserPhotos\$*<CoreID>*$.jpg splits
            // into base + UserPhotos\, <CoreID> and .jpg; with CoreID = CO35823 these join to
            // ...UserPhotos\CO35823.jpg.
            string[] EmpUrlElements = url.Trim().Split(placeholderMarkers, StringSplitOptions.RemoveEmptyEntries);
            
            string composedUrl = String.Empty;
            foreach (string el in EmpUrlElements)
            {
                // Any piece that starts with '<' is parsed as a column reference, even if it lies
                // outside the markers; every other piece is copied as it is.
                if (el[0] == '<')
                {
                    composedUrl += ParseElement(el, dgvRowColNameValuesList);
                }
                else
                {
                    composedUrl += el;
                }
            }
            return composedUrl;

        }

        
        /// Expected passed Element types
        /// <COL_NAME[Range:Start,TotalLen]> : if TotalLen==-1 : TotalLen = colValue.Length - Start
        /// <COL_NAME[Replace:OldVal,NewVal]>
        /// 
        /// Ex: Original Value : CoreID = CO35823
        /// <CoreID[Range:2,-1]>   -> 35823  COL_NAME=CoreID START=2 LEN=-1
        /// <CoreID>    -> CO35823
        static string ParseElement(string el, Dictionary<string, string> dgvColNameValuesList){
            string composedElStr = string.Empty;
            try
            {
                string[] elementDelimiters = { "<", ">", "[", "]" };
                // Each bracket pair becomes its own entry, so <CoreID[Range:2,-1]> gives CoreID
                // and Range:2,-1. The first entry is the column name. A name that is not in the
                // dictionary leaves the value empty, and any later functions then work on that
                // empty string.
                string[] parsedElements = el.Trim().Split(elementDelimiters, StringSplitOptions.RemoveEmptyEntries);
                
                int i;
                if (parsedElements.Length > 0)
                {
                    if (dgvColNameValuesList.ContainsKey(parsedElements[0]))
                    {
                        composedElStr = dgvColNameValuesList[parsedElements[0]];
                    }
                }
                else{
                    return string.Empty;
                }

                // handle all other possible fuctions : i.e. Range , Replace
                for (i = 1; i < parsedElements.Length; i++)
                {
                    string[] parseFuncitons = { ":", "," };
                    // Functions run left to right on the running value, so <Name[Replace:
                    // ,_][Range:0,3]> replaces spaces first and then cuts. Empty parts are kept,
                    // so Replace:a, gives Replace, a and an empty string, which deletes every a.
                    // Unknown function names are ignored.
                    string[] Function = parsedElements[i].Trim().Split(parseFuncitons, StringSplitOptions.None);
                    switch (Function[0])
                    {
                        case "Range":
                            {
                                int start = Convert.ToInt32(Function[1]);
                                // Range:Start,Len takes Len characters from Start, and -1 means up
                                // to the end. Example: CO35823 with Range:2,-1 gives len = 7 - 2 =
                                // 5 and the result 35823.
                                int len = Convert.ToInt32(Function[2]);

                                if (len == (-1))
                                {
                                    len = (composedElStr.Length - start);
                                }
                                composedElStr = composedElStr.Substring(start, len);
                            }
                            break;
                        case "Replace":
                            {
                                composedElStr = composedElStr.Replace(Function[1], Function[2]);
                            }
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception er)
            {
                // Any error in a function, such as a missing argument, a non-numeric Range, a
                // range past the end of the value or an empty Replace old value, shows a message
                // naming the element and is logged. The element then contributes nothing to the
                // URL.
                frmMain.ApplicationExceptionUserMessage(er, "Syntax Error in Url link\n" + el);
                AppLogger.LogMsgErr1("EmployeeInfo.cs: ParseElement : Syntax Error in Url link\n" + el + "\n Exception:" + er.Message.ToString());
                return string.Empty;
            }

            return composedElStr;
        }


        public static void ShowInfo(Form parentForm, EmpUrl empUrlType, SiteBrowseMethod siteBrwoseMethod, Dictionary<string, string> dgvPerRowColNameValuesList)
        {
            // An exception from composing or showing ends the call without a message; parse errors
            // have already been reported by ParseElement.
            try
            {
                // Once the form exists, the parentForm passed on later calls is not used here.
                if (m_photoForm == null)
                {
                    m_photoForm = new PhotoForm(parentForm);
                }

                string empInfoUrl = ComposeEmployeeUrl(empUrlType, dgvPerRowColNameValuesList);

                // An empty address ends the call before anything is shown, for example when no
                // photo template is stored.
                if (empInfoUrl == null || empInfoUrl.Length == 0)
                {
                    return;
                }

                AppLogger.LogMsgInfo4("EmployeeInfo.cs: ShowInfo: empInfoUrl=" + empInfoUrl);


                switch (empUrlType)
                {
                    case EmpUrl.EmpPhotoUrl:
                        {
                            EmpPhotoUrlShowPicture(empInfoUrl, dgvPerRowColNameValuesList, parentForm);
                        }
                        break;
                    case EmpUrl.EmpSiteUrl:
                    default:
                        //not photo : by site browse method
                        switch (siteBrwoseMethod)
                        {
                            // The composed address is given to Process.Start as the file name. The
                            // shared start info and process are reused on every call.
                            case SiteBrowseMethod.ProccesStart:
                                if (empInfoUrl.Length > 0)
                                {
                                    psi.CreateNoWindow = true;
                                    psi.FileName = empInfoUrl;
                                    psi.WindowStyle = ProcessWindowStyle.Normal;
                                    process.StartInfo = psi;
                                    process.Start();
                                }
                                break;
                            case SiteBrowseMethod.WebBrowser:
                                // Closing the previous window runs webBrwoserForm_Closing, which
                                // clears the field before the new window is made, so only one
                                // browser window is kept at a time.
                                if (WebBrwoserForm != null)
                                {
                                    WebBrwoserForm.Close();
                                }
                                WebBrwoserForm = new Form();
                                WebBrwoserForm.WindowState = FormWindowState.Maximized;
                                WebBrwoserForm.FormBorderStyle = FormBorderStyle.Sizable;
                                WebBrwoserForm.TopMost = true;
                                WebBrwoserForm.ControlBox = true;
                                WebBrwoserForm.ShowInTaskbar = false;
                                WebBrwoserForm.Closing += new CancelEventHandler(webBrwoserForm_Closing);
                                
                                //set WebBrwoserForm width and height
                                WebBrwoserForm.Width = 500;
                                WebBrwoserForm.Height = 500;

                                Uri uriAddress = new Uri(empInfoUrl);
                                WebBrowser webBrwoserv1 = new WebBrowser();
                                webBrwoserv1.Dock = DockStyle.Fill;
                                WebBrwoserForm.Controls.Add(webBrwoserv1);
                                webBrwoserv1.Navigate(empInfoUrl);
                                webBrwoserv1.Show();
                                WebBrwoserForm.Show();
                                break;
                            case SiteBrowseMethod.None:
                            default:
                                break;
                        }
                        break;
                }
            }
            catch
            {
            }
        }

        static void EmpPhotoUrlShowPicture(string empInfoUrl, Dictionary<string, string> dgvPerRowColNameValuesList, Form parentForm)
        {
            // Layout is suspended while the name, numbers and image change, and resumed before the
            // form is shown.
            m_photoForm.SuspendLayout();
            

            try
            {
                // All four keys must be present. A missing key throws and leads to the placeholder
                // image, and SetPhotoInfo is then skipped, so the form keeps the name and numbers
                // it had before.
                string fName = dgvPerRowColNameValuesList["FirstName"];
                string lName = dgvPerRowColNameValuesList["LastName"];
                string phone = dgvPerRowColNameValuesList["Phone"];
                string mobile = dgvPerRowColNameValuesList["Mobile"];

                //remove all blanks from phones, and fill in the outgoing form
                phone = phone.Replace(" ", "").TrimStart(new char[] { });
                mobile = mobile.Replace(" ", "").TrimStart(new char[] { });

                m_photoForm.SetPhotoInfo(fName + " " + lName, phone, mobile);

                // Image.FromFile takes the path as it is, so a backslash is made this system's
                // separator.
                m_photoForm.m_pictureBoxUserPhoto.Load(empInfoUrl.Replace('\\', System.IO.Path.DirectorySeparatorChar));
                FillPictureBoxWithItsImage(m_photoForm.m_pictureBoxUserPhoto);
            }
            catch (Exception )
            {
                // On any failure the old image is cleared and No_Photo_Available.jpg from the
                // application folder is tried. If that load also fails, the box stays empty and
                // the form is still shown.
                m_photoForm.m_pictureBoxUserPhoto.Image = null;
                m_photoForm.m_pictureBoxUserPhoto.Invalidate();
                try
                {
                    m_photoForm.m_pictureBoxUserPhoto.Load(AppDomain.CurrentDomain.BaseDirectory + @"No_Photo_Available.jpg");
                    FillPictureBoxWithItsImage(m_photoForm.m_pictureBoxUserPhoto);
                }
                catch {
                }
            }

            m_photoForm.ResumeLayout(false);

            m_photoForm.ShowPicture();
        }

        static void webBrwoserForm_Closing(object sender, CancelEventArgs e)
        {
            // Detaches itself, disposes and removes the window's controls, then clears the field
            // so that ShowInfo creates a fresh window next time.
            WebBrwoserForm.Closing -= new CancelEventHandler(webBrwoserForm_Closing);
            foreach (Control ctrl in WebBrwoserForm.Controls)
            {
                ctrl.Dispose();
                WebBrwoserForm.Controls.Remove(ctrl);
            }

            WebBrwoserForm = null;
        }



        public static void HidePhoto()
        {
            if (m_photoForm != null)
            {
                // Clears and repaints the picture box before hiding; the form itself is kept for
                // the next ShowInfo.
                m_photoForm.m_pictureBoxUserPhoto.Image = null;
                m_photoForm.m_pictureBoxUserPhoto.Invalidate();
                m_photoForm.HidePicture();
            }
        }

        static void FillPictureBoxWithItsImage(PictureBox pb)
        {
            try
            {
                // If the box has no image, reading its size throws, and the catch leaves the box
                // unchanged.
                Image img = pb.Image;

                Size destinationSize = GenerateImageDimensions(img.Width, img.Height, pb.Width, pb.Height);

                // The scaled bitmap, drawn with high-quality interpolation, replaces the loaded
                // image, which is released, and is centered in the box.
                Bitmap resizedImage = new Bitmap(destinationSize.Width, destinationSize.Height);
                Graphics newGraph = Graphics.FromImage(resizedImage);
                newGraph.InterpolationMode = InterpolationMode.HighQualityBicubic;
                newGraph.DrawImage(img, 0, 0, destinationSize.Width, destinationSize.Height);
                newGraph.Dispose();

                pb.Image = null;
                pb.SizeMode = PictureBoxSizeMode.CenterImage;
                pb.Image = resizedImage;
                img.Dispose();
            }
            catch {
            }
           
        }

        private static Size GenerateImageDimensions(int currW, int currH, int destW, int destH)
        {
            double ratio = 0.0;

            // Portrait images are fitted to the box height; all others, squares included, are
            // fitted to its width, keeping the aspect ratio. The other side is not compared with
            // the box. Example: 300x400 into 200x200 gives ratio 0.5 and 150x200, while 400x300
            // gives 200x150. The int casts truncate fractions.
            if (currH > currW)
            {
                ratio = destH / (double)currH;
            }
            else
            {
                ratio = destW / (double)currW;
            }
            return new Size((int)(currW * ratio), (int)(currH * ratio));
        }
    }
}
