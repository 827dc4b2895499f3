// Scripts of the recipe module (the list of recipe buttons) and the recipe viewer.
var recipeButton = [], recipeColumn = [], controlPrefix = '';

function clearArrays() { recipeButton = []; recipeColumn = []; }

function RecipeButtonObject(id, text, extra) { this.id = id; this.text = text; this.extra = extra; }

// Brings the list of recipes into view.
function RVInit() {
    var column = document.getElementById(recipeColumn[1]);
    if (column) column.scrollIntoView();
}

// Fits a viewer panel to the window.
function doPanelResize(id) {
    var panel = document.getElementById(id);
    if (panel) panel.style.minHeight = Math.max(0, window.innerHeight - panel.offsetTop - 20) + 'px';
}

// Shows only the quantity column of class cls (the first when cls is empty) and keeps the choice in
// the cookie "<recipe id>.selectedQ".
function toggleQuantity(cls) {
    if (typeof recipeQuantities == 'undefined' || recipeQuantities.length == 0) return;
    if (!cls) cls = recipeQuantities[0].ColumnClass;
    for (var i = 0; i < recipeQuantities.length; i++) {
        var cells = document.getElementsByClassName(recipeQuantities[i].ColumnClass);
        for (var j = 0; j < cells.length; j++) cells[j].style.display = recipeQuantities[i].ColumnClass == cls ? '' : 'none';
    }
    var rid = /[?&]rid=([^&]*)/i.exec(location.search);
    if (rid) document.cookie = rid[1].toLowerCase() + '.selectedQ=' + cls + '; path=/';
}

// The media carousel: a click on an item (id LanguageId.GroupId.RecipeId.ImageId) shows it below
// through the page method GetMedia.
document.addEventListener('click', function (e) {
    for (var item = e.target; item && item.id !== undefined; item = item.parentNode) {
        if (item.id.split('.').length == 4 && item.parentNode.tagName == 'LI') {
            PageMethods.GetMedia(item.id, function (html) { document.getElementById('mediacontainer').innerHTML = html; });
            return;
        }
    }
});
