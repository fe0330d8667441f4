// Search script of the page that AlvaLio.exe writes. The page defines qterms, nurls and index, whose
// keys are lower-cased words, each with the numbers of the pages that hold it; item s_N links page N.

// Word characters as the indexer's pattern reads them: letters, digits and underscores of any language.
var wordPattern = /[\p{L}\p{Mn}\p{Nd}\p{Pc}]+/gu;

// Shows the items of the pages that hold every word of the query, and hides the others.
function do_search() {
    qterms = document.getElementById("q").value.toLowerCase().match(wordPattern) || [];
    var found = 0;
    for (var page = 0; page < nurls; page++) {
        var hit = qterms.length > 0;
        for (var t = 0; hit && t < qterms.length; t++) {
            hit = Object.prototype.hasOwnProperty.call(index, qterms[t]) && index[qterms[t]].indexOf(page) >= 0;
        }
        document.getElementById("s_" + page).style.display = hit ? "" : "none";
        if (hit) found++;
    }
    document.getElementById("some_results").style.display = found > 0 ? "block" : "none";
    document.getElementById("no_results").style.display = found > 0 ? "none" : "block";
}
