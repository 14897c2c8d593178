/*
 * Exercises the library's UI helpers inside real forms and files. It covers tri-state check
 * propagation in a tree, hiding empty grid columns, node ordering, class images loaded through a
 * mapping file in the common application data folder, image merging, resizing and loading, and
 * language switching of resources. Tests that touch shared state restore it: the class image
 * folder is deleted only when the test created it, and the resource culture is reset to null.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon.ClassImages;
using FenroNor.UIElements;
using Xunit;

namespace FenroNor.PlantToolsCommon.Tests
{
    public class ControlTests
    {
        [Fact]
        public void TriStateTreeViewPropagatesChecksUpAndDown()
        {
            using (Form form = new Form())
            {
                TriStateTreeView tree = new TriStateTreeView { CheckBoxes = true, IsTreeMember = n => true };
                TreeNode parent = tree.Nodes.Add("P");
                TreeNode a = parent.Nodes.Add("A");
                TreeNode b = parent.Nodes.Add("B");
                form.Controls.Add(tree);
                // Shown so the tree and its nodes are live controls when the checks change.
                form.Show();

                // Checking one of two children checks the parent and gives it state image 2; with
                // both children checked, the test expects image 1.
                a.Checked = true;
                Assert.True(parent.Checked);
                Assert.Equal(2, parent.StateImageIndex);

                // Unchecking the parent propagates down to its children.
                parent.Checked = false;
                Assert.False(a.Checked);

                a.Checked = true;
                b.Checked = true;
                Assert.Equal(1, parent.StateImageIndex);
            }
        }

        [Fact]
        public void DataGridViewExHidesEmptyColumns()
        {
            using (Form form = new Form())
            {
                DataGridViewEx grid = new DataGridViewEx { AllowUserToAddRows = false };
                grid.Columns.Add("Tag", "Tag");
                grid.Columns.Add("Note", "Note");
                // The single data row has a null Note cell, so Note is the only empty column.
                grid.Rows.Add("P-1", null);
                form.Controls.Add(grid);
                form.Show();

                grid.HideEmptyColumns = true;
                Assert.False(grid.Columns["Note"].Visible);
                Assert.True(grid.Columns["Tag"].Visible);
                // Turning the flag off makes the hidden column visible again.
                grid.HideEmptyColumns = false;
                Assert.True(grid.Columns["Note"].Visible);
            }
        }

        [Fact]
        public void NodeSorterPutsFoldersFirstAndSortsNaturally()
        {
            TreeNode file2 = new TreeNode("Drawing 2") { Tag = new ExplorerTagObject(TreeNodeExplorerType.Document) };
            TreeNode file10 = new TreeNode("drawing 10") { Tag = new ExplorerTagObject(TreeNodeExplorerType.Document) };
            TreeNode folder = new TreeNode("Z folder") { Tag = new ExplorerTagObject(TreeNodeExplorerType.Folder) };
            TreeNode[] nodes = { file10, folder, file2 };

            // Folders sort first in both runs. With the third flag true, "Drawing 2" comes before
            // "drawing 10" by number; with it false, text order puts "drawing 10" first.
            Array.Sort(nodes, new NodeSorter(true, true, true, true));
            Assert.Equal(new[] { folder, file2, file10 }, nodes);
            Array.Sort(nodes, new NodeSorter(true, true, false, true));
            Assert.Equal(new[] { folder, file10, file2 }, nodes);
        }

        [Fact]
        public void ClassImagesComeFromTheMappingFile()
        {
            string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "FenroNor/PlantTools/General/ClassImages");
            // Remembered so the finally block deletes the folder only if this test created it.
            bool existed = Directory.Exists(folder);
            Directory.CreateDirectory(folder);
            try
            {
                using (Bitmap red = new Bitmap(4, 3))
                {
                    // The file is found through the ImageName "PumpImage" in the mapping written
                    // next.
                    red.Save(Path.Combine(folder, "PumpImage.png"), System.Drawing.Imaging.ImageFormat.Png);
                }
                new ClassImagesMapping
                {
                    MappingList = new System.Collections.Generic.List<ClassImagesMapping.ClassImageData>
                    {
                        new ClassImagesMapping.ClassImageData { ClassName = "Pump", ProjectPartType = "PID", ImageName = "PumpImage" },
                    }
                }.ToXmlFile(Path.Combine(folder, "Mapping.xml"));

                // The lookup by "pump" finds the "Pump" mapping regardless of case. With the
                // second argument true, no image exists until SetClassImage stores one, which is
                // then returned as the same instance.
                Assert.Equal(new Size(4, 3), ClassImagesProvider.GetClassImage("pump", false).Size);
                Assert.Null(ClassImagesProvider.GetClassImage("Pump", true));
                using (Bitmap replacement = new Bitmap(2, 2))
                {
                    ClassImagesProvider.SetClassImage("Pump", true, replacement);
                    Assert.Same(replacement, ClassImagesProvider.GetClassImage("Pump", true));
                }
            }
            finally
            {
                if (!existed)
                    Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void ImageProcessingResizesMergesAndLoadsSafely()
        {
            using (Bitmap a = new Bitmap(10, 4))
            using (Bitmap b = new Bitmap(6, 8))
            {
                a.SetResolution(96, 96);
                // a is 10x4 and b is 6x8. Side by side with a gap of 2 gives 10+2+6=18 by
                // max(4,8)=8. Stacked with -5 gives max(10,6)=10 by 4+8=12, so the negative gap
                // adds nothing.
                Assert.Equal(new Size(18, 8), ImageProcessing.MergeImages(a, b, true, 2).Size);
                Assert.Equal(new Size(10, 12), ImageProcessing.MergeImages(a, b, false, -5).Size);
                // With no first image, the second is returned itself rather than a copy.
                Assert.Same(b, ImageProcessing.MergeImages(null, b, true, 0));
                Assert.Equal(new Size(5, 2), ImageProcessing.ResizeImage(a, new Size(5, 2)).Size);

                string file = Path.Combine(Path.GetTempPath(), "ptc-" + Guid.NewGuid().ToString("N") + ".png");
                a.Save(file, System.Drawing.Imaging.ImageFormat.Png);
                Image loaded = ImageProcessing.LoadImageSafeMode(file);
                // Deleting the file right after loading only works if the loaded image no longer
                // holds the file open, as Image.FromFile would.
                File.Delete(file);
                Assert.Equal(new Size(10, 4), loaded.Size);

                // A GIF loads with a palette (indexed) pixel format.
                a.Save(file, System.Drawing.Imaging.ImageFormat.Gif);
                loaded = ImageProcessing.LoadImageSafeMode(file);
                File.Delete(file);
                Assert.Equal(new Size(10, 4), loaded.Size);
            }
        }

        [Fact]
        public void LocalisationSetsCultureIdsConverterAndHelpFile()
        {
            try
            {
                PlantToolsCommon.SetResourcesLanguage(Language.German);
                Assert.Equal("de", Resources.PlantToolsCommon.Culture.Name);
                PlantToolsCommon.SetResourcesLanguage(Language.English);
                Assert.Equal("en", Resources.PlantToolsCommon.Culture.Name);
            }
            finally
            {
                // Reset so other tests see the resources in the default culture.
                Resources.PlantToolsCommon.Culture = null;
            }
            // The expected culture ids and the help file suffixes follow the language.
            Assert.Equal(407, LanguageHelper.GetLanguageCultureId(Language.German));
            Assert.Equal(409, LanguageHelper.GetLanguageCultureId(Language.English));
            LanguageConverter converter = new LanguageConverter(typeof(Language));
            // The converter turns the enum value into its localised resource text.
            Assert.Equal(Resources.PlantToolsCommon.Language_German, converter.ConvertTo(null, CultureInfo.InvariantCulture, Language.German, typeof(string)));
            Assert.EndsWith("PlantTools-DE.chm", PlantToolsDocumentation.GetHelpFilePath(Language.German));
            Assert.EndsWith("PlantTools-EN.chm", PlantToolsDocumentation.GetHelpFilePath(Language.English));
        }
    }
}
