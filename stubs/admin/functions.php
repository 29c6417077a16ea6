<?php
// Stands in for the admin files of the calling site creator program:
// the login check that every generated admin page begins with.
session_start();

function checkLoggedIn()
{
    return !empty($_SESSION['loggedIn']);
}

function redirectToLogin()
{
    header('Location: login.php');
    exit;
}
