<?php
// Stands in for the admin files of the calling site creator program:
// saves the edits of an edit page into the page's XML and into the published page.
include_once("./functions.php");
if (!checkLoggedIn()) {
    redirectToLogin();
}

// The value posted for an element of the XML, on one line as the published page holds it
function postedValue($id)
{
    $field = ($id == "LMTextTitle") ? "LMTextTitle" : "TA" . $id;
    if (!isset($_POST[$field])) {
        return null;
    }
    return preg_replace('/\s*[\r\n]+\s*/', ' ', trim($_POST[$field]));
}

// A line of the published page with new content, its indentation and line ending kept
function replaceLine($line, $content)
{
    $indent = substr($line, 0, strspn($line, " \t"));
    $ending = substr($line, strlen(rtrim($line, "\r\n")));
    return $indent . $content . $ending;
}

$xmlPage = $_POST['HiddenXMLPage'];
$htmlPage = str_replace('\\', '/', $_POST['HiddenHTMLPage']);

$xml = new DOMDocument();
$xml->load($xmlPage);
$values = array();
foreach ($xml->getElementsByTagName('element') as $element) {
    $id = $element->getElementsByTagName('id')->item(0)->textContent;
    $value = postedValue($id);
    if ($value !== null) {
        $values[$id] = $value;
        $node = $element->getElementsByTagName('value')->item(0);
        while ($node->firstChild) {
            $node->removeChild($node->firstChild);
        }
        $node->appendChild($xml->createCDATASection($value));
    }
}
$xml->save($xmlPage);

$lines = file($htmlPage);
for ($i = 0; $i < count($lines); $i++) {
    if (strpos($lines[$i], '<title>') === 0 && isset($values['LMTextTitle'])) {
        $lines[$i] = replaceLine($lines[$i], '<title>' . $values['LMTextTitle'] . '</title>');
    } elseif (preg_match("/^\\s*<div id='([^']*)'/", $lines[$i], $div) && isset($values[$div[1]]) && $i + 1 < count($lines)) {
        $i++;
        $lines[$i] = replaceLine($lines[$i], $values[$div[1]]);
    }
}
file_put_contents($htmlPage, implode('', $lines));

header('Location: ' . $_POST['HiddenBackPage']);
