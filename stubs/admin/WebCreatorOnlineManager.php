<?php
// Stands in for the admin files of the calling site creator program:
// reads the XML of a page as GeneratePHPAdminPage writes it.
class WebCreatorOnlineManager
{
    private $values = array();

    public function loadCurrentXML($path)
    {
        $this->values = array();
        foreach (simplexml_load_file($path)->element as $element) {
            $this->values[(string)$element->id] = (string)$element->value;
        }
    }

    public function writeXMLValue($id)
    {
        if (isset($this->values[$id])) {
            echo htmlspecialchars($this->values[$id]);
        }
    }
}
