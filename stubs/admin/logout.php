<?php
// Stands in for the admin files of the calling site creator program: ends the session.
include_once("./functions.php");
$_SESSION = array();
session_destroy();
header('Location: login.php');
